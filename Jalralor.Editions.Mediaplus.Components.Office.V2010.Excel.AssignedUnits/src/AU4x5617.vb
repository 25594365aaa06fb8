' Grades one Excel exercise that asks for a lookup formula in cell I33 of the first sheet, driving
' the workbook through the phases the base class defines. PreInit saves the user's settings into a
' field that TestComplete restores, so PreInit must run first. Init copies the exercise file and
' opens the copy, InitComplete adds comments and selections and saves it, and PreTest finds that
' same path and checks sheets and comments. Test reads the formula text, checks its arguments at
' fixed character offsets and writes a score of 0 or 100 with a message.
#Region "Imports"

Imports AssignedUnit = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Interop
Imports System.Reflection
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

#End Region

#Region ""

''' <summary>
''' Each phase override returns at once with any non-Ok state a helper reports, and otherwise
''' returns the base class result. Test is the exception: it returns Ok itself once the score is
''' set.
''' </summary>
Friend Class AU4x5617
    Inherits AssignedUnitModel

#Region "Members"

#Region "Enumerations"

    ''' <summary>
    ''' Error numbers set on the wrapped exception in each method's generic catch, one per phase
    ''' plus one for RowSorted, so a logged error shows where it arose.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x5617_PreInit_Error = 2180176
        AU4x5617_Init_Error = 2180177
        AU4x5617_InitComplete_Error = 2180178
        AU4x5617_PreTest_Error = 2180179
        AU4x5617_Test_Error = 2180180
        AU4x5617_TestComplete_Error = 2180181
        AU4x5617_RowSorted_Error = 2180183
    End Enum

#End Region

    ''' <summary>
    ''' User settings that PreInit saves from the source file path and TestComplete hands back to
    ''' RestoreParamUser. It stays Nothing when PreInit returns early or fails.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region ' Members '

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#Region "Properties"

    ''' <summary>
    ''' Shadows hides the base member of the same name, so only code typed as this class reaches
    ''' this accessor, which reads and writes pioPaths directly. Every phase builds its file paths
    ''' from it.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths

        End Get
        Set
            pioPaths = Value
        End Set
    End Property

#End Region ' Properties '

#Region "Methods"

#Region "interface methods"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim ioReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' On a non-Ok application state nothing else runs, so the common tasks are skipped and
            ' no settings are saved.
            If (ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            Else
                My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
                Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim errorExcept As New WindowsApplicationException(
                                    "Une erreur est survenue durant la phase de pré - initialisation de " &
                                    "la classe : " & Me.GetType.ToString,
                                    ex)
            errorExcept.ErrorNumber = enuExceptionNumber.AU4x5617_PreInit_Error
            Trace.TraceError("Error : " & errorExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw errorExcept
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFilesInfos As FileInfos = Nothing
        Dim oFoldersInfos As FolderInfos = Nothing
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' The file is copied from the source folder to the folder given by
            ' Paths.Item(Resources) under File_DestinationName_1. PreTest and TestComplete find
            ' the working file through the same folder and key, so these must stay in step.
            oFoldersInfos = New FolderInfos()
            oFoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Me.Paths.Item(Me.Resources)
            oFilesInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oFilesInfos)
            FileSystem.FileCopy(oFoldersInfos)

            ' The copy is opened, not the source. Every optional argument of Workbooks.Open is
            ' passed as Type.Missing so Excel uses its defaults.
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(oFoldersInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))),
                                                                                   System.Type.Missing,
                                                                                   System.Type.Missing,
                                                                                   System.Type.Missing,
                                                                                   System.Type.Missing,
                                                                                   System.Type.Missing,
                                                                                   System.Type.Missing,
                                                                                   System.Type.Missing,
                                                                                   System.Type.Missing,
                                                                                   System.Type.Missing,
                                                                                   System.Type.Missing,
                                                                                   System.Type.Missing,
                                                                                   System.Type.Missing,
                                                                                   System.Type.Missing)
            ' Activation makes this the ActiveWorkbook that InitComplete and Test pick up without
            ' a path.
            oWorkBook.Activate()
            If (Not oWorkBook Is Nothing) Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            My.Component.Init.FinalTasks(Me.Resources,
                            Me.Paths.SourceFilePath,
                            IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.PersonalFolder,
                                                Me.Resources.JalralorExerciseFolder)))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim errorExcept As New WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " &
                    Me.GetType.ToString,
                    ex)
            errorExcept.ErrorNumber = enuExceptionNumber.AU4x5617_Init_Error
            Trace.TraceError("Error : " & errorExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw errorExcept
        Finally
            ' Only the local references are dropped; the workbook stays open for the later phases.
            oWorkBook = Nothing
            oFilesInfos = Nothing
            oFoldersInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Works on whatever workbook is active, which is the copy that Init opened and activated.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oWorksBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            oWorksBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Each row pairs a sheet number with a cell: sheet 1 K79 and sheet 2 K13. PreTest
            ' checks comments at exactly these cells through IsCommentOK, so a change here needs
            ' the same change there.
            Dim lLargeur As Object(,) = {{1, "K79"}, {2, "K13"}}

            My.Component.InitComplete.CreateComment(Me.Resources, oWorksBook, lLargeur)

            ' Same sheet-number and cell shape, listed with sheet 2 before sheet 1, and passed to
            ' ActiveCell in that order.
            Dim lWindowsActiveCell As Object(,) = {{2, "A1"}, {1, "A29"}}
            My.Component.InitComplete.ActiveCell(Me.Resources, oWorksBook, lWindowsActiveCell)

            ' Saving keeps the comments and selections in the copied file that PreTest later finds
            ' by its path.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim errorExcept As New WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " &
                    Me.GetType.ToString,
                    ex)
            errorExcept.ErrorNumber = enuExceptionNumber.AU4x5617_InitComplete_Error
            Trace.TraceError("Error : " & errorExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw errorExcept
        Finally
            oWorksBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim ioReadyState As AssignedUnit.ReadyState
        Try

            ' The checks run in a fixed order and the first non-Ok state is returned at once, so
            ' each later check may assume the earlier ones passed.
            ioReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            My.Component.ApplicationManager.Activate()

            ioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' oWorkBook starts as Nothing and every later check uses it, so this call is what
            ' supplies the workbook. The path must match the one Init copied to.
            ioReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBook, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.Item(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBook)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBook)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' Sheet index 1 is the first sheet, the same one Test grades.
            ioReadyState = My.Component.PreTest.IsSheetActive(Me.Resources, oWorkBook.Sheets(1))
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsSheetActive(Me.Resources, oWorkBook.Sheets(1))
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' Comments are checked at the same sheet and cell pairs that InitComplete created.
            ioReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 1, "K79")
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 2, "K13")
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim errorExcept As New WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré-test de la classe : " &
                Me.GetType.ToString,
                ex)
            errorExcept.ErrorNumber = enuExceptionNumber.AU4x5617_PreTest_Error
            Trace.TraceError("Error : " & errorExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw errorExcept
        Finally
            oWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Each grading exit sets result.Score to 0 or 100 with a message and returns an Ok state, so
    ''' the grade lives in result and not in the returned state. Failures are checked in order and
    ''' the first one decides the response, from B through I.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' An Integer set to Nothing is 0. It stays 0 when neither lookup name is found, which the
        ' check further down relies on.
        Dim vVLookUpBegin As Integer = Nothing

        Dim oWorksBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oCommon As New Excel.AssignedUnits.Tools.Common
        Dim sFormula As String = ""
        Dim sFormula2 As String = ""
        Dim sRowSortedT1 As String = ""


        ' Je crée un objet résultat
        result = New Interfaces.AssignedUnit.Result

        ' Je référence mon classeur qui contient cette unité d'apprentissage
        oWorksBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        ' The workbook and sheet are fetched before the Try, so a failure here leaves the method
        ' without the wrapping and error number below.
        oWorkSheet = oWorksBook.Sheets(1)

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            'Si la formule n'est pas présente
            If Not Convert.ToBoolean(oWorkSheet.Range("I33").HasFormula) Then
                ' A constant or empty I33 fails with response B before any parsing.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Every plus sign is removed and semicolons become commas. This keeps the fixed
                ' offsets below on the same characters; for example, a plus before the function
                ' name would otherwise shift everything by one.
                sFormula = oWorkSheet.Range("I33").Formula.ToString().Replace("+", "").Replace(";", ",")
            End If

            'Si la fonction RECHERCHE est présente avec RECHERCHEV
            If sFormula.IndexOf(Me.Resources.GetStringValue("Var_VLookUpName")) <> -1 Then
                ' vVLookUpBegin holds the name's length, not its position, so the offsets below
                ' assume the name sits at the start of the text. With a length of 8, H33 is read
                ' at 9 to 11, the range start at 13 to 16, the end column at 17 and the end row at
                ' 18 to 19. The column index is read at 21, a comma at 22, and the fourth argument
                ' from 23 up to, but not including, the last character.
                vVLookUpBegin = Me.Resources.GetStringValue("Var_VLookUpName").Length
            End If

            'Si la fonction RECHERCHE est présente avec RECHERCHEV
            If sFormula.IndexOf(Me.Resources.GetStringValue("Var_VLookUpName1")) <> -1 Then
                ' This is checked after the first name, so when both match, this length wins.
                vVLookUpBegin = Me.Resources.GetStringValue("Var_VLookUpName1").Length
            End If

            'Si la fonction RECHERCHE n'est ni utilisée avec RECHERCHEV alors test echoué Bug 461
            If vVLookUpBegin = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' When the formula evaluates to an error, the resource function name is applied to
            ' I33's absolute address, giving text of the form name($I$33), and the sheet evaluates
            ' it. Only a result of 7 lets grading continue; any other error kind fails with
            ' response E.
            If oCommon.isErrorFormula(oWorkSheet.Range("I33"), Me.Resources) Then
                'Si la formule n'est pas RECHERCHE alors test echoué
                Dim errorType As String = Me.Resources.GetStringValue("ErrorTypeFormula") & "(" & oWorkSheet.Range("I33").Address() & ")"
                If CInt(oWorkSheet.Evaluate(errorType)) <> 7 Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_E")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            'Si H33 ne figure pas au premier parametre test echoué
            If Not sFormula.Substring(vVLookUpBegin + 1, 3) = "H33" Then
                ' The first argument must be exactly the three characters H33, so an absolute form
                ' such as $H$33 fails here with response F.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Si le 2ème paramètre n'est pas A33: ou A32: ou si le premier caractère suivant est inférieur à D ou si les 2 caractères suivants ne sont pas 77 alors test echoué
            If Not sFormula.Substring(vVLookUpBegin + 5, 4) = "A33:" And Not sFormula.Substring(vVLookUpBegin + 5, 4) = "A32:" OrElse (Asc(sFormula.Substring(vVLookUpBegin + 9, 1)) < 68) OrElse Not sFormula.Substring(vVLookUpBegin + 10, 2) = "77" Then
                ' The condition reads as ((not A33: and not A32:) or column letter below "D"
                ' or row not "77"). VB's And binds tighter than OrElse. 68 is the character code
                ' of "D", so an end column of D or any later letter passes, and the end row
                ' must be exactly 77.
                result.Score = 0
                ' For example, A33:D77 and A32:F77 pass. A33:B77 fails because B is below D, and
                ' A33:D100 fails because its two row characters read 10.
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Si le numéro de colonne n'est pas 4 alors test echoué
            If sFormula.Substring(vVLookUpBegin + 13, 1) <> "4" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' A closing parenthesis at this position means there is no fourth argument, which also
            ' fails with response I.
            If sFormula.Substring(vVLookUpBegin + 14, 1) = "," Then
                'Si le 4eme parametre est 0 ou le code exact
                'Si ce n'est pas le code exact alors résultat erronné

                'S'il n'y a pas le mot clé Exact dans le paramètre 4 de la fonction...
                Dim parameterFour As String = sFormula.Substring(vVLookUpBegin + 15, (sFormula.Length - (vVLookUpBegin + 16)))
                ' parameterFour is the text after that comma minus the final character, e.g. 0
                ' from ",0)". It passes when it equals the exact-match resource word, ignoring
                ' case, or is exactly 0, so values like 00 or 0 with a trailing space fail.
                If Not parameterFour.ToLower = Me.Resources.GetStringValue("Var_ExactCode").ToLower And Not parameterFour.ToLower = "0" Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_I")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Else
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check above has passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim errorExcept As New WindowsApplicationException(
                "Une erreur est survenue durant la phase du test de la classe : " &
                Me.GetType.ToString,
                ex)
            errorExcept.ErrorNumber = enuExceptionNumber.AU4x5617_Test_Error
            Trace.TraceError("Error : " & errorExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw errorExcept
        Finally
            oWorksBook = Nothing
            oWorkSheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim ioReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' A None state from the common tasks still closes every file in the working and
            ' template folders before that state is returned. Any other non-Ok state is returned
            ' without closing anything.
            ioReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ioCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If ioCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Edit mode is checked before any file is closed.
            ioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Its outcome is not checked, so the steps below run whatever it does.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Restores the settings PreInit saved, after the exercise files are closed and before
            ' the final sweep of the folders.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim errorExcept As New WindowsApplicationException(
                "Une erreur est survenue durant la phase du testcomplete de la classe : " &
                    Me.GetType.ToString,
                    ex)
            errorExcept.ErrorNumber = enuExceptionNumber.AU4x5617_TestComplete_Error
            Trace.TraceError("Error : " & errorExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw errorExcept
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region ' interface methods '

    ''' <summary>
    ''' Donne un nom approximatif pour un tri future. Trie de même la chaine de caractère si necessaire pour 2 questions identiques dont l'ordre à juste changé
    ''' </summary>
    ''' <remarks>
    ''' Fonction qui ne sert plus dans ce point car on ne fait plus de tri. Elle est gardée si un jour on veut trouver une valeur proche, le tri sera nécessaire
    ''' </remarks>
    ''' <param name="oSheet">Feuille de calcul à trier</param>
    ''' <param name="bFirstRow">Laisser à False cette feuilel ne contient pas les 2 questions sur la même ligne</param>
    ''' <returns>Une chaine de caractère trié</returns>
    <Obsolete("Fonction qui ne sert plus dans ce point car on ne fait plus de tri. Elle est gardée si un jour on veut trouver une valeur proche, le tri sera nécessaire")>
    Private Function RowSorted(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet, bFirstRow As Boolean) As String
        Dim oCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim sRowSorted As String = ""
        Dim sTemp As String = ""

        TraceHelp.DebutTrace(Me.GetType.ToString, "RowSorted")
        Try
            ' Reads columns A to E of row 33, or of row 76 when bFirstRow is False, and joins
            ' their text with hyphens; nothing is sorted here. Empty cells add an empty segment,
            ' so the values A, B, empty, D, E give A-B--D-E.
            For iCol As Integer = 1 To 5
                'On parcours la plage des 5 colones
                If bFirstRow Then
                    'Soit sur la première ligne
                    oCell = oSheet.Cells(33, iCol)
                Else
                    'Soit sur la deuxieme ligne si c'est la deuxieme question
                    oCell = oSheet.Cells(76, iCol)
                End If

                ' Value is Nothing for an empty cell, and it becomes an empty string so that
                ' ToString is never called on Nothing.
                If oCell.Value() Is Nothing Then
                    sTemp = ""
                Else
                    sTemp = oCell.Value().ToString
                End If

                'Si c'est la premiere cellule iCol = 1 alors c'est un code exact et il ne faut pas utiliser le séparateur
                If iCol = 1 Then
                    sRowSorted = sRowSorted & sTemp
                Else
                    sRowSorted = sRowSorted & "-" & sTemp
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "RowSorted")
            Throw
        Catch ex As Exception
            Dim errorExcept As New WindowsApplicationException(
                "Une erreur est survenue durant l'appel de la fonction RowSorted de la classe : " &
                    Me.GetType.ToString,
                    ex)
            errorExcept.ErrorNumber = enuExceptionNumber.AU4x5617_RowSorted_Error
            Trace.TraceError("Error : " & errorExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "RowSorted")
            Throw errorExcept
        Finally
            oCell = Nothing
        End Try
        ' The joined text is also written to the trace before it is returned.
        TraceHelp.FinTrace(Me.GetType.ToString, "RowSorted", sRowSorted)
        Return sRowSorted
    End Function

#End Region ' Methods '

End Class

#End Region
