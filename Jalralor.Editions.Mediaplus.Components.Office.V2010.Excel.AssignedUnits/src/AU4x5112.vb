' Drives one Excel exercise through the AssignedUnitModel lifecycle: PreInit checks the
' application and saves the user's settings, Init copies the exercise workbook into the working
' folder and opens it, InitComplete adds comments and cell positions and saves, PreTest checks
' that the workbook can be graded, Test grades cell E5 of the first sheet, and TestComplete closes
' files and restores the saved settings. Each override does its own work first and calls the
' base-class method only at the end, returning early with a non-Ok ReadyState when a check fails.
' pioUserParameters carries state from PreInit to TestComplete, so PreInit must succeed before
' TestComplete can restore real settings. Every method wraps unexpected errors in a
' WindowsApplicationException tagged with its own number from enuExceptionNumber, while a
' WindowsApplicationException is passed on untouched.
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnit

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.My.Resources
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.My.Component

Imports Office = Microsoft.Office.Core
Imports Core = Jalralor.Editions.Mediaplus.Client.Plugin.Core
Imports Utils = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Utils

Friend Class AU4x5112
    Inherits AssignedUnitModel

    '-----------------------------
    ' Déclarations des variables
    '-----------------------------

    Dim pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance and used only by CheckE5Content to ask whether E5's formula
    ''' evaluates to an error; pioUserParameters above is filled only by PreInit and read back by
    ''' TestComplete, so it stays Nothing if PreInit returned early.
    ''' </summary>
    Dim pioCommon As New Tools.Common

    '------------------------------------------------------------------------------------
    ' Déclaration des exceptions pour cette classe de 2179409 -> 2179415
    ' Intervalle attribué : 2179409 -> 2179415
    '------------------------------------------------------------------------------------

    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each lifecycle method and CheckE5Content sets exactly one of these on the exceptions it
        ''' wraps, so the number in a log identifies the failing phase; any new member must stay
        ''' inside the assigned range.
        ''' </summary>
        AU4x5112_PreInit_Error = 2179409
        AU4x5112_Init_Error = 2179410
        AU4x5112_InitComplete_Error = 2179411
        AU4x5112_PreTest_Error = 2179412
        AU4x5112_Test_Error = 2179413
        AU4x5112_TestComplete_Error = 2179414
        AU4x5112_CheckE5Content_Error = 2179415
    End Enum

    '-----------------
    ' Propriétés
    '-----------------

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so code holding this object as an
    ''' AssignedUnitModel sees the base Paths, not this one; this class reads it for the source
    ''' folder, Paths(Resources), the personal folder and the template folder.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths
        Get
            Paths = pioPaths
        End Get

        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " Public Function "

    '*************************************************************************
    ' Function: PreInit
    ' Param :
    ' Return :
    ' Date de création :
    ' Date de modification : 15/09/11
    ' Description : Cette fonction est appelée avant le chargement du contenu 
    '               de l'écran
    ' Attention : PreInit est appelé avant la PreInit de la classe de base 
    '             : AssignedUnitModel
    '*************************************************************************
    Public Overrides Function PreInit() As ReadyState

        ' DebutTrace opens a trace scope that every exit path closes with a matching FinTrace,
        ' which is why each early Return and each Catch calls FinTrace first.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim ready As ReadyState

            ' When the application is not valid, the non-Ok state goes straight back and
            ' MyBase.PreInit is never called.
            ready = My.Component.PreInit.IsValidApplication(Resources)

            If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ready

            Else

                My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
                ' Settings are saved only on the Ok path; this object is what TestComplete later
                ' hands to RestoreParamUser, so without this line TestComplete passes Nothing
                ' there.
                pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Throw without an argument keeps the original exception, its error number and stack
            ' trace, so errors already tagged lower down are not wrapped a second time.
            Throw

        Catch ex As Exception

            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' carrying this phase's number, and is logged through Trace before being thrown.
            Dim WindowsEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

            WindowsEx.ErrorNumber = enuExceptionNumber.AU4x5112_PreInit_Error
            Trace.TraceError("Error : " & WindowsEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw WindowsEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when the application check passed and the settings were saved; the
        ' base-class result becomes this method's result.
        Return MyBase.PreInit()

    End Function

    '**********************************************
    ' Function: Init
    ' Param :
    ' Return : System.String
    ' Date de création :
    ' Date de modification : 
    ' Description :
    ' Attention : Init est appeler avant l'Init de la classe de base 
    '             : AssignedUnitModel
    '**********************************************
    Public Overrides Function Init() As ReadyState

        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing


        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try


            ' The source is the exercise source folder; the destination is Paths(Resources), the
            ' same folder PreTest searches for File_DestinationName_1, so both must keep resolving
            ' to the same place.
            folderInfos = New Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths(Resources)

            ' One entry maps File_SourceName_1 to File_DestinationName_1, so the file is renamed
            ' as it is copied; further entries in FileInfosList would copy more files.
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            ' The copy has to finish before Workbooks.Open below, which opens the copied file in
            ' the destination folder rather than the source file.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            ' Si le fichier se trouve déjà dans l'onglet récent d'Excel,
            ' au moment de son ouverture, il recevra le focus de façon systématique ce qui peut 
            ' avoir pour conséquence de fermer la fenêtre d'énoncé.
            ' Dans le code, cette anomalie a été corrigée par l'ajout de l'activation uniquement 
            ' dans le cas ou l'ouverture initiale du fichier a été correctement exécutée

            wb = ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(folderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            wb.Activate()

            ' Maximizing acts on ActiveWindow, so it relies on the Activate call above having
            ' brought the new workbook's window to the front.
            If Not wb Is Nothing Then

                'appliquer la taille à la fenêtre que vous manipulez
                'si vous voulez l'agrandir (par exemple le fichier excel et le fichier word sont 
                'de petite taille, il serait interessant d'appliquer cette instruction, à contrario si 
                'le fichier doit rester de la taille anormale (le fichier est dans l'initial fait pour
                'avoir cette taille) ne mettez pas l'instruction.

                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            End If

            ' FinalTasks receives the source folder and the full path of the exercise folder under
            ' the personal folder; it runs after the workbook is open and inside the Try, so its
            ' failures carry the Init number.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim WindowsEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            WindowsEx.ErrorNumber = enuExceptionNumber.AU4x5112_Init_Error
            Trace.TraceError("Error : " & WindowsEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw WindowsEx

        Finally

            ' Finally runs on every exit, including the rethrows, and only drops these local
            ' references; the workbook itself stays open in Excel.
            wb = Nothing
            fileInfos = Nothing
            folderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    '**********************************************
    ' Function: InitComplete
    ' Param :
    ' Return : System.String
    ' Date de création :
    ' Date de modification : 
    ' Description :
    ' Attention : InitComplete est appelée avant 
    '           : l'InitComplete de la classe de base 
    '           : AssignedUnitModel
    '**********************************************
    Public Overrides Function InitComplete() As ReadyState

        Dim comments(,) As Object
        Dim cells(,) As Object
        Dim wb As Microsoft.Office.Interop.Excel.Workbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' The workbook that Init opened and activated is taken to still be the active one;
            ' nothing in this method opens it again.
            wb = ApplicationManager.Application.ActiveWorkbook
            ' Each row pairs a number with a cell address; PreTest later calls IsCommentOK with
            ' exactly these two pairs, 1 with D11 and 2 with D11, so a change here must be
            ' mirrored there.
            comments = New Object(1, 1) {{1, "D11"}, {2, "D11"}}
            My.Component.InitComplete.CreateComment(Resources, wb, comments)

            ' Same number-and-address layout, with rows 2/A1 then 1/B12, handed to ActiveCell in
            ' that order.
            cells = New Object(1, 1) {{2, "A1"}, {1, "B12"}}

            My.Component.InitComplete.ActiveCell(Resources, wb, cells)
            ' Saving writes the new comments and cell positions into the copied file on disk.
            ApplicationManager.Application.ActiveWorkbook.Save()


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim WindowsEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            WindowsEx.ErrorNumber = enuExceptionNumber.AU4x5112_InitComplete_Error
            Trace.TraceError("Error : " & WindowsEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw WindowsEx

        Finally

            wb = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    '*************************************************
    ' Function: PreTest
    ' Param :
    ' Return : ReadyState
    ' Date de création :
    ' Date de modification : 
    ' Description :
    ' Attention : PreTest est appelée avant le PreTest
    '           : de la classe de base
    '           : AssignedUnitModel
    '*************************************************
    Public Overrides Function PreTest() As ReadyState

        Dim ready As ReadyState
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objsCommentsIndexes As Object(,)

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Checks run in a fixed order and the first non-Ok state is returned as is, so later
            ' checks may assume earlier ones passed; IsSheetActive, for one, reads wb.Sheets(1),
            ' which only works once the workbook was found and its sheets checked.
            ready = My.Component.PreTest.CommonTasks(Resources)

            If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            Else
                ' Excel is brought to the front after the common tasks and before the edit-mode
                ' check.
                ApplicationManager.Activate()

                ready = My.Component.PreTest.IsInEditMode(Resources)
                If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return ready
                End If


                ' wb starts as Nothing and is assigned nowhere else in this method, so every later
                ' check that reads wb depends on this call filling it; the path built here must
                ' match the one Init opened.
                ready = My.Component.PreTest.GetWorkBook(Resources, wb, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
                If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return ready
                End If


                ' Unlike the checks around it, this one receives the file name rather than wb.
                ready = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
                If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return ready
                End If


                ready = My.Component.PreTest.IsWorkBookActive(Resources, wb)
                If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return ready
                End If

                ready = My.Component.PreTest.IsSheetNumberOK(Resources, wb)
                If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return ready
                End If

                ready = My.Component.PreTest.IsSheetsNameOK(Resources, wb)
                If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return ready
                End If

                ' Excel sheet indexes start at 1, so this is the first sheet, the same one Test
                ' grades.
                ready = My.Component.PreTest.IsSheetActive(Resources, wb.Sheets(1))
                If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return ready
                End If


                ' Both rows carry 1, with the cells B5 and D5, in the same two-row
                ' number-and-address shape used in InitComplete.
                objsCommentsIndexes = New Object(1, 1) {{1, "B5"}, {1, "D5"}}

                ready = My.Component.PreTest.IsValidCell(Resources, wb, objsCommentsIndexes)
                If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return ready
                End If


                ' Together with the next check, confirms the two comments InitComplete placed in
                ' D11 are still there.
                ready = My.Component.PreTest.IsCommentOK(Resources, wb, 1, "D11")
                If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return ready
                End If

                ready = My.Component.PreTest.IsCommentOK(Resources, wb, 2, "D11")
                If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return ready
                End If

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim WindowsEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

            WindowsEx.ErrorNumber = enuExceptionNumber.AU4x5112_PreTest_Error
            Trace.TraceError("Error : " & WindowsEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw WindowsEx

        Finally

            'Libérer les objets

            wb = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest

    End Function

    '*************************************************
    ' Function: Test
    ' Param :
    ' Return : ReadyState
    ' Date de création :
    ' Date de modification :
    ' Description :
    '*************************************************
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        ' result is replaced before anything else, so the caller always gets a fresh Result; these
        ' lines sit before the Try, so a failure reading ActiveWorkbook leaves without the Test
        ' error number.
        result = New Result()
        wb = ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            With ApplicationManager.Application

                ' Grades the first sheet of whatever workbook is active, the same workbook and
                ' sheet that PreTest's IsWorkBookActive and IsSheetActive checks ran against.
                oSheet = wb.Sheets(1)


                ' A failed check still returns Ok: the run itself succeeded and the grade travels
                ' in result, where CheckE5Content has already set score 0 and the matching
                ' message; the trace tag is MP instead of Ok.
                If CheckE5Content(result, oSheet) = False Then

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "MP")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)

                End If

                ' Full marks only when every check in CheckE5Content passed.
                result.Score = 100
                result.Message = Resources.HtmlWellDone

            End With

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim WindowsEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

            WindowsEx.ErrorNumber = enuExceptionNumber.AU4x5112_Test_Error
            Trace.TraceError("Error : " & WindowsEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw WindowsEx

        Finally

            oSheet = Nothing
            wb = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function


    '******************************************************
    ' Function: TestComplete
    ' Param :
    ' Return : ReadyState
    ' Date de création :
    ' Date de modification : 
    ' Description :
    ' Attention : TestComplete est appelée avant le 
    '           : TestComplete de la classe de base
    '           : AssignedUnitModel
    '******************************************************
    Public Overrides Function TestComplete() As ReadyState

        Dim ready As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try


            ' When CommonTasks is not Ok, its state is returned without the edit-mode check, file
            ' closing or settings restore below; a None state also triggers closing the files in
            ' the exercise and template folders first.
            ready = My.Component.TestComplete.CommonTasks(Resources)

            If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then

                If ready.ReadyState = ReadyState.EnuReadyState.None Then

                    ' The close result is kept apart, so the Mp state is what is returned below
                    ' unless the close fails.
                    Dim readyClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    If readyClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return readyClose
                    End If


                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return ready

            End If

            ' Reuses the edit-mode check from PreTest; a non-Ok state stops here before any file
            ' is closed.
            ready = My.Component.PreTest.IsInEditMode(Resources)

            If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return ready
            End If

            ' Nothing is read back from CloseWorkingFile, unlike CloseOtherFiles on the next line,
            ' whose state can end the method.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ready = My.Component.TestComplete.CloseOtherFiles(Resources)

            If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready

            End If

            ' Puts back the settings PreInit saved in pioUserParameters; it runs after the Excel
            ' files are closed and before the folder sweep.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Same folder sweep as the None branch above, now on the normal path; a failure here
            ' returns before the base TestComplete runs.
            ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return ready

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As Exception

            Dim WindowsEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)

            WindowsEx.ErrorNumber = enuExceptionNumber.AU4x5112_TestComplete_Error
            Trace.TraceError("Error : " & WindowsEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WindowsEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function

#End Region
#Region "Functions "

    ''' <summary>
    ''' Checks cell E5 of the given sheet in five steps, stopping at the first failure: empty
    ''' displayed text gives Html_Response_A, no formula B, a formula that pioCommon reports as an
    ''' error C, formula text matching neither accepted form D, and a style and number format that
    ''' both miss E. On failure it sets result to score 0 with that message and returns False; on
    ''' success it leaves result untouched and returns True, and Test then fills in the score.
    ''' </summary>
    Private Function CheckE5Content(ByRef result As Result, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean

        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oStyle As Microsoft.Office.Interop.Excel.Style = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckE5Content")

        Try

            ' Passing Missing as the second argument makes this the single cell E5.
            oRange = sheet.Range("E5", System.Reflection.Missing.Value)

            ' Text is the text Excel displays, not the stored value, so this tests what the user
            ' sees in E5.
            If oRange.Text.ToString = "" Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString, "CheckE5Content", "False - Html_Response_A")
                Return False

            End If

            ' HasFormula comes back as Object through interop, hence CBool; for a single cell it
            ' is True or False.
            If Not CBool(oRange.HasFormula) Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "CheckE5Content", "False - Html_Response_B")
                Return False

            End If

            If pioCommon.isErrorFormula(oRange, Resources) Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType.ToString, "CheckE5Content", "False - Html_Response_C")
                Return False
            End If

            ' Formula gives the formula in English A1 notation whatever Excel's language, and the
            ' comparison is an exact string match, so extra spaces or a different reference form
            ' such as $A$5 instead of A5 lead to Html_Response_D; two forms are accepted,
            ' Var_A5Formula and Var_A5FormulaReverse.
            Dim sFormula As String = oRange.Formula.ToString

            If sFormula <> Resources.GetStringValue("Var_A5Formula") And _
                sFormula <> Resources.GetStringValue("Var_A5FormulaReverse") Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckE5Content", "False - Html_Response_D")
                Return False

            End If

            oStyle = oRange.Style

            ' Fails only when both tests miss: the style name differs from Var_A5Style and
            ' Var_A5Format does not appear in NumberFormat. A cell with the expected style passes
            ' whatever its format, and one whose format contains the expected text passes whatever
            ' its style. VB And does not short-circuit, so NumberFormat is read even when the
            ' style already matches.
            If oStyle.Value.ToString <> Resources.GetStringValue("Var_A5Style") And _
                    InStr(1, oRange.NumberFormat.ToString, Resources.GetStringValue("Var_A5Format")) = 0 Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckE5Content", "False - Html_Response_E")
                Return False

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckE5Content")
            Throw

        Catch ex As Exception

            Dim WindowsEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la cellule A5 de la classe : " & Me.GetType.ToString, ex)

            WindowsEx.ErrorNumber = enuExceptionNumber.AU4x5112_CheckE5Content_Error
            Trace.TraceError("Error : " & WindowsEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckE5Content")
            Throw WindowsEx

        Finally

            ' Runs on every exit, including the five early False returns.
            oRange = Nothing
            oStyle = Nothing


        End Try

        ' Reached only when all five checks passed; Test then sets the score to 100.
        TraceHelp.FinTrace(Me.GetType.ToString, "CheckE5Content", "True")
        Return True


    End Function

#End Region

End Class
