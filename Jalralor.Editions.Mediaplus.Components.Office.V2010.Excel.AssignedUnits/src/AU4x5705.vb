' Grades one Excel exercise through lifecycle overrides of AssignedUnitModel that run in the order
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit saves the user's parameters
' into pioUserParameters, and TestComplete hands them back after the exercise files are closed.
' Init copies the exercise workbook and opens the copy. InitComplete places comments, sets active
' cells and saves. PreTest verifies that the same workbook, sheets and comments are still in
' place. Test grades the formula in E9 of the third sheet by writing trial values into E7 and
' comparing E9's text, with isTextConditionOK restoring E7 from sInitValueE7 after each trial.
Option Explicit On 
Option Strict On

Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports System.IO
Imports Microsoft.Win32
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Class Name:        AU4x5705_v1
''' Description:       calcul simple
''' Creation Date:     07/03/2009
''' Modification Date: 04/04/2011
''' </summary>
Friend Class AU4x5705 : Inherits AssignedUnitModel

#Region "Code Component"

#Region "Private Enums"

    ''' <summary>
    ''' One error number per phase, stored on the WindowsApplicationException that wraps an
    ''' unexpected failure in that phase; isTextConditionOK has its own number so its failures can
    ''' be told apart from the rest of Test.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

        AU4x5705_PreInit_Error = 2180109
        AU4x5705_Init_Error = 2180110
        AU4x5705_InitComplete_Error = 2180111
        AU4x5705_PreTest_Error = 2180112
        AU4x5705_Test_Error = 2180113
        AU4x5705_TestComplete_Error = 2180114

        AU4x5705_isTextConditionOK_Error = 2180197

    End Enum

#End Region


#Region "Private Var "

    ''' <summary>
    ''' Filled by PreInit from SaveParamUser and passed back to RestoreParamUser in TestComplete, so
    ''' it is Nothing unless PreInit reached that line.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Preprivate properties"

    ''' <summary>
    ''' Always returns Guid.Empty; this class supplies no identifier of its own.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes pioPaths, which is not declared in this class; the getter casts it back to
    ''' Component.Paths, and CType throws if it holds an incompatible type.
    ''' </summary>
    Protected Property Paths() As Component.Paths

        Get
            Return CType(pioPaths, Component.Paths)
        End Get

        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "PreInit"

    ''' <summary>
    ''' Stops early and returns the state from IsValidApplication when it is not Ok, so the common
    ''' tasks and the parameter save are skipped in that case; otherwise the final state comes from
    ''' MyBase.PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            Dim isApplicationOk As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            If Not isApplicationOk.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return isApplicationOk
            End If

            ' Runs only after the application check has passed.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' Must stay in PreInit, because TestComplete restores exactly what is stored here.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch oExcept As WindowsApplicationException

            ' A WindowsApplicationException is rethrown unchanged so it keeps its own error
            ' number; only the trace is closed. Every phase below follows the same pattern.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception

            ' Any other exception is wrapped with the PreInit error number, logged through
            ' Trace.TraceError, and thrown after the trace is closed.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)

            e.ErrorNumber = CInt(enuExceptionNumber.AU4x5705_PreInit_Error)
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw e

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Copies the source workbook into the destination folder under a new name, then opens that
    ''' copy, so later phases work on the copy rather than on the source file.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try

            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The source folder comes from SourceFilePath and the destination folder comes from
            ' Paths.Item for these resources; PreTest and TestComplete rebuild the same
            ' destination path.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.Item(Me.Resources)

            ' The resource keys File_SourceName_1 and File_DestinationName_1 give the file name
            ' before and after the copy.
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            FileSystem.FileCopy(oFolderInfos)

            ' Opens the copied file by combining the destination folder with the destination name
            ' into a full path, the same path PreTest later passes to GetWorkBook.
            oWb = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the copy makes it Excel's ActiveWorkbook, which InitComplete relies on.
            oWb.Activate()

            If Not oWb Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Receives the personal folder combined with the exercise folder name as a full path.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch oExcept As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception

            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)

            e.ErrorNumber = CInt(enuExceptionNumber.AU4x5705_Init_Error)
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw e

        Finally

            'libévent des obj
            oWb = Nothing
            ' Clearing these locals does not close anything in Excel; the opened workbook stays
            ' open for the phases that follow.
            oFileInfos = Nothing
            oFolderInfos = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Works on Excel's active workbook, which is the copy that Init opened and activated.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRng As Microsoft.Office.Interop.Excel.Range = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try

            oWb = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Each row pairs a number with a cell address; PreTest checks these same three pairs
            ' with IsCommentOK, so the two lists must change together.
            My.Component.InitComplete.CreateComment(Me.Resources, oWb, New Object(,) {{1, "D8"}, {2, "K84"}, {3, "G21"}})
            ' Same row layout as the comment table, giving B3, F78 and A1 against the numbers 1, 2
            ' and 3.
            My.Component.InitComplete.ActiveCell(Me.Resources, oWb, New Object(,) {{1, "B3"}, {2, "F78"}, {3, "A1"}})

            ' Saves the prepared workbook so the comments and the selection are part of the file
            ' the student starts from.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()


        Catch oExcept As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception

            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)

            e.ErrorNumber = CInt(enuExceptionNumber.AU4x5705_InitComplete_Error)
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw e

        Finally

            'libévent des obj
            oWb = Nothing
            oSheet = Nothing
            oRng = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Runs a chain of checks in a fixed order and returns the first state that is not Ok. The base
    ''' PreTest is reached only when every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oResult As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try

            oResult = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If

            ' Brings the application forward after the common tasks and before the edit-mode
            ' check.
            My.Component.ApplicationManager.Activate()

            oResult = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If

            ' oWb is Nothing until this call, and the checks after it use oWb, so GetWorkBook has
            ' to come first.
            oResult = My.Component.PreTest.GetWorkBook(Resources, oWb, Path.GetFullPath(Path.Combine(Me.Paths.Item(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWb)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWb)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWb)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If

            ' Requires the third sheet to be the active one, which is the sheet that Test grades.
            oResult = My.Component.PreTest.IsSheetActive(Me.Resources, CType(oWb.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet))
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If

            ' These three checks mirror the comment table written in InitComplete.
            oResult = My.Component.PreTest.IsCommentOK(Me.Resources, oWb, 1, "D8")
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.IsCommentOK(Me.Resources, oWb, 2, "K84")
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.IsCommentOK(Me.Resources, oWb, 3, "G21")
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If

        Catch oExcept As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception

            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)

            e.ErrorNumber = CInt(enuExceptionNumber.AU4x5705_PreTest_Error)
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw e

        Finally

            'libévent des obj
            oWb = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' The grade is returned in result through Score and Message; the ReadyState is Ok whether the
    ''' answer passes or fails, and only exceptions signal a problem.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWs As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oUnitTest As New Tools.Common
        Dim oRangeRef As Microsoft.Office.Interop.Excel.Range = Nothing

        'Création de l'objet result
        result = New Result

        ' These lines run before the Try, so their exceptions propagate without the Test error
        ' number.
        oWb = My.Component.ApplicationManager.Application.ActiveWorkbook
        oWs = CType(oWb.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet)
        oWs.Activate()

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try

            ' Captures E7's local-language formula before the trials overwrite E7, so that
            ' isTextConditionOK can put it back.
            Me.sInitValueE7 = oWs.Range("E7").FormulaLocal.ToString

            oRange = oWs.Range("E9")

            ' A plain value typed into E9 instead of a formula scores 0 with response A.
            If Not Convert.ToBoolean(oRange.HasFormula) Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' Lowercases the formula and strips every parenthesis, so "=IF(E7<600,1,2)" becomes
            ' "=ife7<600,1,2"; the resource strings it is searched for are not lowercased here, so
            ' they must already be lowercase and contain no parentheses to match.
            Dim strFormulaEntered As String = oRange.Formula.ToString.ToLower.Replace("(", "").Replace(")", "")

            ' A formula that does not contain the expected function text scores 0 with response F.
            If strFormulaEntered.ToLower.IndexOf(Resources.GetStringValue("Var_Function")) = -1 Then

                result.Message = Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")
                result.Score = 0
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Both condition texts must appear; a formula missing either one scores 0 with
            ' response E.
            If strFormulaEntered.ToLower.IndexOf(Resources.GetStringValue("Var_Condition1")) = -1 Or _
               strFormulaEntered.ToLower.IndexOf(Resources.GetStringValue("Var_Condition2")) = -1 Then

                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                result.Score = 0
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Runs only after the text checks pass and gives the same response F as a missing
            ' function.
            If oUnitTest.isErrorFormula(oRange, Me.Resources) Then
                result.Message = Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")
                result.Score = 0
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' oRangeRef and the writes below refer to the same cell E7, and E9 is read back after
            ' each write.
            oRangeRef = oWs.Range("E7")

            ' The three trial values fall in the three bands of isTextConditionOK: 580 is below
            ' 600, 650 is between 600 and 1200, and 1250 is above 1200. Each band is tried once.
            oWs.Range("E7").Value = 580
            ' On failure isTextConditionOK has already set the message; only the score is set
            ' here.
            If Not isTextConditionOK(oRangeRef, oRange, result) Then
                result.Score = 0
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            oWs.Range("E7").Value = 650
            If Not isTextConditionOK(oRangeRef, oRange, result) Then
                result.Score = 0
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            oWs.Range("E7").Value = 1250
            If Not isTextConditionOK(oRangeRef, oRange, result) Then
                result.Score = 0
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only when all three trials return the expected text.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oExcept As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception

            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)

            e.ErrorNumber = CInt(enuExceptionNumber.AU4x5705_Test_Error)
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw e

        Finally

            'libévent des obj
            oWb = Nothing
            oWs = Nothing
            oRange = Nothing
            oRangeRef = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Cleans up after grading in the order of common tasks, edit-mode check, closing the working
    ''' file, closing other files, restoring the user parameters, and closing the exercise folders.
    ''' It stops at the first state that is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        Dim oResult As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try


            oResult = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' None still closes every file in the exercise folders before that state is
                ' returned. Other non-Ok states are returned with the files left as they are.
                If oResult.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oCloseResult As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If Not oCloseResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return oCloseResult
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oResult
            End If

            ' Reuses the PreTest edit-mode check before any file is closed.
            oResult = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oResult
            End If

            ' The result of this call is not checked, unlike the closes that follow.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'obliger la fermeture de tous les fichiers
            oResult = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oResult
            End If

            ' Puts back the parameters that PreInit saved, after the exercise files have been
            ' closed.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            ' Covers both the destination folder and the template folder.
            oResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oResult
            End If

        Catch oExcept As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception

            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)

            e.ErrorNumber = CInt(enuExceptionNumber.AU4x5705_TestComplete_Error)
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw e

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

#Region "Private Function "

#Region "Common Tasks"

#Region "Private Var"

    ''' <summary>
    ''' Empty until Test copies E7's FormulaLocal into it; isTextConditionOK writes it back into E7
    ''' after every trial, so E7 ends each trial holding the student's own content.
    ''' </summary>
    Private sInitValueE7 As String = ""

#End Region

#Region "Function verif condition 1"

    ''' <summary>
    ''' Picks the expected text from E7's number: below 600 gives Var_Text1, above 1200 gives
    ''' Var_Text3, and anything from 600 to 1200 inclusive gives Var_Text2, so 600 and 1200 both
    ''' expect Var_Text2. It compares that text with E9's value, ignoring case on both sides. A
    ''' mismatch sets response B, C or D and returns False, leaving the score to the caller. An
    ''' empty E9 makes Value.ToString throw, and that failure is wrapped with this method's error
    ''' number. The Finally block restores E7 on every path, including the early returns.
    ''' </summary>
    Private Function isTextConditionOK(ByVal oRangeRef As Microsoft.Office.Interop.Excel.Range, _
                          ByVal oRange As Microsoft.Office.Interop.Excel.Range, _
                          ByRef result As Result) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "isTextConditionOK")

        Try

            ' Holds E7's value as passed in by Test, converted to Double.
            Dim dblValE8 As Double = CDbl(oRangeRef.Value)
            If dblValE8 < 600 Then
                ' The low band expects Var_Text1, and a mismatch gives response B.
                If (Not oRange.Value.ToString.ToLower = Resources.GetStringValue("Var_Text1").ToLower) Then
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "isTextConditionOK", "Html_Response_B")
                    Return False
                End If
            ElseIf dblValE8 > 1200 Then
                ' The high band expects Var_Text3, and a mismatch gives response D.
                If (Not oRange.Value.ToString.ToLower = Resources.GetStringValue("Var_Text3").ToLower) Then
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "isTextConditionOK", "Html_Response_D")
                    Return False
                End If
            Else
                ' The middle band, including both boundaries, expects Var_Text2, and a mismatch
                ' gives response C.
                If (Not oRange.Value.ToString.ToLower = Resources.GetStringValue("Var_Text2").ToLower) Then
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "isTextConditionOK", "Html_Response_C")
                    Return False
                End If
            End If

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "isTextConditionOK", "True")
            Return True

        Catch oExcept As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "isTextConditionOK")
            Throw
        Catch ex As Exception

            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du isTextConditionOK de la classe : " & Me.GetType().ToString, ex)

            e.ErrorNumber = CInt(enuExceptionNumber.AU4x5705_isTextConditionOK_Error)
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "isTextConditionOK")
            Throw e

        Finally
            'remise val init E7
            oRangeRef.FormulaLocal = Me.sInitValueE7
        End Try

    End Function

#End Region

#End Region

#End Region

End Class
