' Sets up, checks and grades a spreadsheet exercise by overriding the phases of AssignedUnitModel.
' PreInit checks the host application and saves user settings. Init copies two resource-named
' files into a working folder and opens the first one in Excel. InitComplete places comments,
' selects cells and saves. PreTest checks the workbook's state, Test scores the learner's
' query-table import on the second sheet, and TestComplete closes files and restores the settings
' kept in pioUserParameters. Every method with a Try block rethrows WindowsApplicationException
' unchanged and wraps any other exception with its own number from enuExceptionNumber.
#Region "Imports"

Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports System.IO

#End Region


''' <summary>
''' Grades one exercise in which data from the second copied file is imported into the second sheet
''' of the first copied workbook. The expected cell texts, file names and sheet name come from
''' Resources, so this class and its resources must be changed together.
''' </summary>
Friend Class AU4x5807
    Inherits AssignedUnitModel

#Region "Private Enums"

''' <summary>
''' Holds one error number per method, numbered consecutively from 2180306. Each number is set on
''' the wrapping WindowsApplicationException only when the method catches an exception of another
''' type, so a log entry can be traced back to the method that raised it.
''' </summary>
Private Enum enuExceptionNumber
    AU4x5807_PreInit_Error = 2180306
    AU4x5807_Init_Error = 2180307
    AU4x5807_InitComplete_Error = 2180308
    AU4x5807_PreTest_Error = 2180309
    AU4x5807_Test_Error = 2180310
    AU4x5807_TestComplete_Error = 2180311
    AU4x5807_ImportOK_Error = 2180312
    AU4x5807_CountLink_Error = 2180313
    AU4x5807_RefNameOK_Error = 2180314
End Enum
#End Region

#Region "Private Member Variables"

''' <summary>
''' Holds the user settings captured at the end of a successful PreInit. TestComplete hands them to
''' RestoreParamUser. When PreInit returns early, the field stays Nothing.
''' </summary>
Private pioUserParameters As UserParameters

#End Region

#Region "Public Methods and Properties"

Public Overrides ReadOnly Property Guid() As System.Guid
    Get

    End Get
End Property

''' <summary>
''' Reads and writes pioPaths directly. Shadows hides the base member of the same name, so code that
''' uses a base-typed reference does not reach this accessor.
''' </summary>
Protected Shadows Property Paths() As Component.Paths
    Get
        Return pioPaths
    End Get
    Set(ByVal Value As Component.Paths)
        pioPaths = Value
    End Set
End Property

''' <summary>
''' Validates the host application first. A non-OK state is returned at once, before CommonTasks or
''' SaveParamUser run, and the base PreInit is not called.
''' </summary>
Public Overrides Function PreInit() As ReadyState
    DebutTrace(Me.GetType.ToString(), "PreInit")
    Try

        Dim oInitInfoReady As ReadyState

        oInitInfoReady = My.Component.PreInit.IsValidApplication(Resources)
        If oInitInfoReady.ReadyState <> ReadyState.enuReadyState.OK Then
            FinTrace(Me.GetType.ToString(), "PreInit")
            Return oInitInfoReady
        End If

        My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

        ' Saves the settings read from the source path. TestComplete later restores them from the
        ' same source path.
        pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
    Catch wae As WindowsApplicationException
        FinTrace(Me.GetType.ToString(), "PreInit")
        Throw
    Catch ex As System.Exception
        ' Any other failure becomes a WindowsApplicationException whose inner exception is the
        ' original, so the cause is not lost.
        Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
        myException.ErrorNumber = enuExceptionNumber.AU4x5807_PreInit_Error
        Trace.TraceError("Error : " & myException.ToString)
        FinTrace(Me.GetType.ToString(), "PreInit")
        Throw myException
    End Try
    FinTrace(Me.GetType.ToString(), "PreInit")
    Return MyBase.PreInit()
End Function

''' <summary>
''' Copies the exercise files, then opens and maximizes the working copy. The folders chosen here
''' must match the ones PreTest and TestComplete look in later.
''' </summary>
Public Overrides Function Init() As ReadyState
    Dim oFileInfos As FileInfos
    Dim oFolderInfos As FolderInfos
    Dim oWbInput As Microsoft.Office.Interop.Excel.Workbook = Nothing
    DebutTrace(Me.GetType.ToString(), "Init")
    Try

        oFolderInfos = New FolderInfos
        oFolderInfos.SourceFolder = Paths.SourceFilePath
        ' Paths(Resources) is also the folder PreTest searches for the workbook and TestComplete
        ' empties. Changing it here alone would leave those phases pointing at the wrong place.
        oFolderInfos.DestinationFolder = Paths(Resources)
        ' Each FileInfos pairs a source name with a destination name. The second pair's
        ' destination name is the text Test and CountLink look for in a query table's connection.
        oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
        oFolderInfos.FileInfosList.Add(oFileInfos)
        oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
        oFolderInfos.FileInfosList.Add(oFileInfos)

        ' The copy must finish before the open below, which reads the destination copy of the
        ' first file.
        Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

        ' Opens the destination copy of the first pair only. The second file stays closed and
        ' serves as the import source the learner connects to.
        oWbInput = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
        With oWbInput
            .Activate()
        End With
        If Not oWbInput Is Nothing Then
            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
        End If

        My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

    Catch wae As WindowsApplicationException
        FinTrace(Me.GetType.ToString(), "Init")
        Throw
    Catch ex As System.Exception
        Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
        myException.ErrorNumber = enuExceptionNumber.AU4x5807_Init_Error
        Trace.TraceError("Error : " & myException.ToString)
        FinTrace(Me.GetType.ToString(), "Init")
        Throw myException
    Finally
        ' Runs on success and on failure alike, dropping the local references to the Excel
        ' workbook and file descriptors.
        oWbInput = Nothing
        oFileInfos = Nothing
        oFolderInfos = Nothing
    End Try
    FinTrace(Me.GetType.ToString(), "Init")
    Return MyBase.Init()
End Function

''' <summary>
''' Prepares the opened workbook before the learner starts, working on ActiveWorkbook, which Init
''' has just activated.
''' </summary>
Public Overrides Function InitComplete() As ReadyState
    Dim oXlBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
    Dim oRange As Object(,)
    DebutTrace(Me.GetType.ToString(), "InitComplete")
    Try

        oXlBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        ' Each row pairs a one-based sheet index with a cell address: sheet 1 L13 and sheet 2 E4.
        ' PreTest checks these two comments by the same pairs, so the two places must stay in
        ' step.
        oRange = New Object(,) {{1, "L13"}, {2, "E4"}}
        My.Component.InitComplete.CreateComment(Resources, oXlBook, oRange)
        ' Selects A1 on both sheets, using the same index-and-address row layout as the comment
        ' array.
        oRange = New Object(,) {{1, "A1"}, {2, "A1"}}
        My.Component.InitComplete.ActiveCell(Resources, oXlBook, oRange)

        ' Saves so that the comments and selections are written to the working copy on disk.
        My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

    Catch wae As WindowsApplicationException
        FinTrace(Me.GetType.ToString(), "InitComplete")
        Throw
    Catch ex As System.Exception
        Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
        myException.ErrorNumber = enuExceptionNumber.AU4x5807_InitComplete_Error
        Trace.TraceError("Error : " & myException.ToString)
        FinTrace(Me.GetType.ToString(), "InitComplete")
        Throw myException
    Finally
        oXlBook = Nothing
    End Try
    FinTrace(Me.GetType.ToString(), "InitComplete")
    Return MyBase.InitComplete()
End Function

''' <summary>
''' Runs the checks in a fixed order and returns the first non-OK state unchanged. The base PreTest
''' runs only when every check passes.
''' </summary>
Public Overrides Function PreTest() As ReadyState
    Dim oInitInfoReady As ReadyState
    Dim oXlBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
    DebutTrace(Me.GetType.ToString(), "PreTest")
    Try
        oInitInfoReady = My.Component.PreTest.CommonTasks(Resources)
        If oInitInfoReady.ReadyState <> ReadyState.enuReadyState.OK Then
            FinTrace(Me.GetType.ToString(), "PreTest")
            Return oInitInfoReady
        End If

        ' The Excel application is activated before the edit-mode check and before any workbook
        ' lookups.
        My.Component.ApplicationManager.Activate()

        oInitInfoReady = My.Component.PreTest.IsInEditMode(Resources)
        If oInitInfoReady.ReadyState <> ReadyState.enuReadyState.OK Then
            FinTrace(Me.GetType.ToString(), "PreTest")
            Return oInitInfoReady
        End If

        ' oXlBook is passed in while still Nothing, and the checks that follow use it. Those
        ' checks therefore depend on this call having found the workbook at the path built from
        ' the destination folder and the first destination name.
        oInitInfoReady = My.Component.PreTest.GetWorkBook(Resources, oXlBook, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
        If oInitInfoReady.ReadyState <> ReadyState.enuReadyState.OK Then
            FinTrace(Me.GetType.ToString(), "PreTest")
            Return oInitInfoReady
        End If

        oInitInfoReady = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
        If oInitInfoReady.ReadyState <> ReadyState.enuReadyState.OK Then
            FinTrace(Me.GetType.ToString(), "PreTest")
            Return oInitInfoReady
        End If

        oInitInfoReady = My.Component.PreTest.IsWorkBookActive(Resources, oXlBook)
        If oInitInfoReady.ReadyState <> ReadyState.enuReadyState.OK Then
            FinTrace(Me.GetType.ToString(), "PreTest")
            Return oInitInfoReady
        End If

        oInitInfoReady = My.Component.PreTest.IsSheetNumberOK(Resources, oXlBook)
        If oInitInfoReady.ReadyState <> ReadyState.enuReadyState.OK Then
            FinTrace(Me.GetType.ToString(), "PreTest")
            Return oInitInfoReady
        End If

        oInitInfoReady = My.Component.PreTest.IsSheetsNameOK(Resources, oXlBook)
        If oInitInfoReady.ReadyState <> ReadyState.enuReadyState.OK Then
            FinTrace(Me.GetType.ToString(), "PreTest")
            Return oInitInfoReady
        End If

        ' Sheets is one-based, so index 2 is the second sheet, the one Test grades.
        oInitInfoReady = My.Component.PreTest.IsSheetActive(Resources, oXlBook.Sheets(2))
        If oInitInfoReady.ReadyState <> ReadyState.enuReadyState.OK Then
            FinTrace(Me.GetType.ToString(), "PreTest")
            Return oInitInfoReady
        End If

        ' Checks the comment placed by InitComplete on sheet 1 at L13. The next call checks the
        ' comment on sheet 2 at E4.
        oInitInfoReady = My.Component.PreTest.IsCommentOK(Resources, oXlBook, 1, "L13")
        If oInitInfoReady.ReadyState <> ReadyState.enuReadyState.OK Then
            FinTrace(Me.GetType.ToString(), "PreTest")
            Return oInitInfoReady
        End If

        oInitInfoReady = My.Component.PreTest.IsCommentOK(Resources, oXlBook, 2, "E4")
        If oInitInfoReady.ReadyState <> ReadyState.enuReadyState.OK Then
            FinTrace(Me.GetType.ToString(), "PreTest")
            Return oInitInfoReady
        End If


    Catch wae As WindowsApplicationException
        FinTrace(Me.GetType.ToString(), "PreTest")
        Throw
    Catch ex As System.Exception
        Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
        myException.ErrorNumber = enuExceptionNumber.AU4x5807_PreTest_Error
        Trace.TraceError("Error : " & myException.ToString)
        FinTrace(Me.GetType.ToString(), "PreTest")
        Throw myException
    Finally
        oXlBook = Nothing
    End Try
    FinTrace(Me.GetType.ToString(), "PreTest")
    Return MyBase.PreTest()
End Function

''' <summary>
''' Fills result with a score of 0 or 100 and a message key, stopping at the first failed check in
''' this order: A3 empty (A), import values wrong (F), no matching connection (D), more than one
''' (B), no matching workbook name (C), wrong range (E). A failed grade still returns an OK
''' ReadyState. Only an exception signals a phase failure.
''' </summary>
Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

    Dim oXlBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
    Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
    Dim oCells1 As Microsoft.Office.Interop.Excel.Range = Nothing
    Dim oQueries As Microsoft.Office.Interop.Excel.QueryTable = Nothing
    Dim oName As Microsoft.Office.Interop.Excel.Name = Nothing
    Dim iCount As Integer

    ' result is replaced before the Try block, so a caller always receives a fresh object even
    ' when an exception is thrown.
    result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
    oXlBook = My.Component.ApplicationManager.Application.ActiveWorkbook

    DebutTrace(Me.GetType.ToString(), "Test")
    Try

        ' Activating the second sheet matters because ImportOK, CountLink and the QueryTable
        ' search below all read oXlBook.ActiveSheet.
        oSheet = oXlBook.Sheets(2)
        oSheet.Activate()


        oCells1 = oSheet.Range("A3")
        ' Text is the displayed string, so an empty A3 means nothing has been imported at the
        ' top-left of the expected range.
        If oCells1.Text.ToString = "" Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_A")
            FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
            Return New ReadyState(ReadyState.enuReadyState.OK)
        End If

        If Not ImportOK(oXlBook) Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_F")
            FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
            Return New ReadyState(ReadyState.enuReadyState.OK)
        End If

        'Recherche le nombre de connexion dans le fichier
        iCount = CountLink(oXlBook)
        If iCount = 0 Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_D")
            FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
            Return New ReadyState(ReadyState.enuReadyState.OK)
        ElseIf iCount > 1 Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_B")
            FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
            Return New ReadyState(ReadyState.enuReadyState.OK)
        End If

        'Recherche l'objet QueryTable
        For i As Integer = 1 To CType(oXlBook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).QueryTables.Count
            If CType(oXlBook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).QueryTables.Item(i).Connection.ToString.ToLower.IndexOf(Resources.GetStringValue("File_DestinationName_2").ToLower) <> -1 Then
                oQueries = CType(oXlBook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).QueryTables.Item(i)
            End If
        Next

        ' Passes the table found above. RefNameOK compares its name against the workbook names.
        If Not RefNameOK(oXlBook, oQueries) Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_C")
            FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
            Return New ReadyState(ReadyState.enuReadyState.OK)
        End If

        'Teste sur la plage de données
        For i As Integer = 1 To oXlBook.Names.Count
            If oXlBook.Names.Item(i).Name.ToLower.Replace(Resources.GetStringValue("Name_Sheet_2").ToLower & "!", "") = oQueries.Name.ToLower Then
                oName = oXlBook.Names.Item(i)
            End If
        Next
        ' The name must refer to exactly $A$3:$G$14 on the second sheet, which is 7 columns by 12
        ' rows. The comparison is done in lower case, so the expected string is written in lower
        ' case too.
        If oName.RefersTo.ToString.ToLower <> "=" & Resources.GetStringValue("Name_Sheet_2").ToLower & "!$a$3:$g$14" Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_E")
            FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
            Return New ReadyState(ReadyState.enuReadyState.OK)
        End If

        ' Reached only when every check above has passed.
        result.Score = 100
        result.Message = Resources.HtmlWellDone

    Catch wae As WindowsApplicationException
        FinTrace(Me.GetType.ToString(), "Test")
        Throw
    Catch ex As System.Exception
        Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
        myException.ErrorNumber = enuExceptionNumber.AU4x5807_Test_Error
        Trace.TraceError("Error : " & myException.ToString)
        FinTrace(Me.GetType.ToString(), "Test")
        Throw myException
    Finally
        oXlBook = Nothing
        oSheet = Nothing
        oCells1 = Nothing
        oQueries = Nothing
        oName = Nothing
    End Try
    FinTrace(Me.GetType.ToString(), "Test", "Ok")

    Return New ReadyState(ReadyState.enuReadyState.OK)

End Function

''' <summary>
''' Cleans up after the exercise. It closes the working and other files, restores the settings saved
''' in PreInit, and closes everything left in the exercise folders, returning the first non-OK state
''' it meets.
''' </summary>
Public Overrides Function TestComplete() As ReadyState
    DebutTrace(Me.GetType.ToString(), "TestComplete")
    Try
        Dim oInitInfoReady As ReadyState
        oInitInfoReady = My.Component.TestComplete.CommonTasks(Resources)
        If oInitInfoReady.ReadyState <> ReadyState.enuReadyState.OK Then
            'ATTENTION : Ne pas tester le fichier si il n'a pas été ouvert !!!
            If oInitInfoReady.ReadyState = ReadyState.enuReadyState.None Then
                Dim oCloseInfoReady As ReadyState
                oCloseInfoReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                If oCloseInfoReady.ReadyState <> ReadyState.enuReadyState.OK Then
                    FinTrace(Me.GetType.ToString(), "TestComplete")
                    Return oCloseInfoReady
                End If
            End If
            FinTrace(Me.GetType.ToString(), "TestComplete")
            Return oInitInfoReady
        End If

        ' Reuses the PreTest edit-mode check, so no file is closed while it reports a non-OK
        ' state.
        oInitInfoReady = My.Component.PreTest.IsInEditMode(Resources)
        If oInitInfoReady.ReadyState <> ReadyState.enuReadyState.OK Then
            FinTrace(Me.GetType.ToString(), "TestComplete")
            Return oInitInfoReady
        End If

        ' The result of CloseWorkingFile is not checked, unlike CloseOtherFiles below, so its
        ' outcome cannot stop the cleanup.
        My.Component.TestComplete.CloseWorkingFile(Resources, 2)
        oInitInfoReady = My.Component.TestComplete.CloseOtherFiles(Resources)
        If oInitInfoReady.ReadyState <> ReadyState.enuReadyState.OK Then
            FinTrace(Me.GetType.ToString(), "TestComplete")
            Return oInitInfoReady
        End If

        ' Hands back the settings captured in PreInit for the same source path.
        My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
        oInitInfoReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
        If oInitInfoReady.ReadyState <> ReadyState.enuReadyState.OK Then
            FinTrace(Me.GetType.ToString(), "TestComplete")
            Return oInitInfoReady
        End If

    Catch wae As WindowsApplicationException
        FinTrace(Me.GetType.ToString(), "TestComplete")
        Throw
    Catch ex As System.Exception
        Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
        myException.ErrorNumber = enuExceptionNumber.AU4x5807_TestComplete_Error
        Trace.TraceError("Error : " & myException.ToString)
        FinTrace(Me.GetType.ToString(), "TestComplete")
        Throw myException
    End Try
    FinTrace(Me.GetType.ToString(), "TestComplete")

    Return MyBase.TestComplete()
End Function

#End Region

#Region "Private Methods"

''' <summary>
''' Returns True only when the four corner cells of the expected import on the active sheet show the
''' resource values. G3 and G12 have "+" removed first, so a displayed "+12" compares as "12". All
''' four texts are trimmed.
''' </summary>
Private Function ImportOK(ByVal oWorkbook As Microsoft.Office.Interop.Excel.Workbook) As Boolean
    DebutTrace(Me.GetType.ToString(), "ImportOK")
    Try
        ' And, unlike AndAlso, reads all four cells even after a mismatch. Any mismatch leads to
        ' the False return at the end.
        If CType(oWorkbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).Range("A3").Text.ToString.Trim = Resources.GetStringValue("Var_CellA3Value") And _
        CType(oWorkbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).Range("A12").Text.ToString.Trim = Resources.GetStringValue("Var_CellA12Value") And _
        CType(oWorkbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).Range("G3").Text.ToString.Trim.Replace("+", "") = Resources.GetStringValue("Var_CellG3Value") And _
        CType(oWorkbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).Range("G12").Text.ToString.Trim.Replace("+", "") = Resources.GetStringValue("Var_CellG12Value") Then
            FinTrace(Me.GetType.ToString(), "ImportOK", "True")
            Return True
        End If

    Catch wae As WindowsApplicationException
        FinTrace(Me.GetType.ToString(), "ImportOK")
        Throw
    Catch ex As System.Exception
        Dim myException As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction ImportOK du point : " & Me.GetType.ToString, ex)
        myException.ErrorNumber = enuExceptionNumber.AU4x5807_ImportOK_Error
        Trace.TraceError("Error : " & myException.ToString)
        FinTrace(Me.GetType.ToString(), "ImportOK")
        Throw myException
    End Try
    FinTrace(Me.GetType.ToString(), "ImportOK", "False")
    Return False
End Function

''' <summary>
''' Counts the query tables on the active sheet whose connection text contains the second
''' destination file name, compared in lower case. It returns 0 early when the sheet has no query
''' tables.
''' </summary>
Private Function CountLink(ByVal oWorkbook As Microsoft.Office.Interop.Excel.Workbook) As Integer
    Dim oQuery As Microsoft.Office.Interop.Excel.QueryTable = Nothing
    Dim iCountQuery As Integer = 0
    DebutTrace(Me.GetType.ToString(), "CountLink")
    Try
        If CType(oWorkbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).QueryTables.Count = 0 Then
            FinTrace(Me.GetType.ToString(), "CountLink", "0")
            Return 0
        End If

        For i As Integer = 1 To CType(oWorkbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).QueryTables.Count

            oQuery = CType(oWorkbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).QueryTables.Item(i)

            ' A table whose name equals the file name minus its last four characters (for
            ' "data.txt", the name "data") and that has no WorkbookConnection makes the whole
            ' count 0. Test then reports response D.
            If oQuery.WorkbookConnection Is Nothing And oQuery.Name.ToLower = Resources.GetStringValue("File_DestinationName_2").ToLower.Substring(0, Resources.GetStringValue("File_DestinationName_2").Length - 4) Then
                FinTrace(Me.GetType.ToString(), "CountLink", "0")
                Return 0
            End If

            ' Each matching table adds one, so importing the same file twice yields 2 and Test
            ' reports response B.
            If oQuery.Connection.ToString.ToLower.IndexOf(Resources.GetStringValue("File_DestinationName_2").ToLower) <> -1 Then
                iCountQuery += 1
            End If
        Next

    Catch wae As WindowsApplicationException
        FinTrace(Me.GetType.ToString(), "CountLink")
        Throw
    Catch ex As System.Exception
        Dim myException As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction CountLink du point : " & Me.GetType.ToString, ex)
        myException.ErrorNumber = enuExceptionNumber.AU4x5807_CountLink_Error
        Trace.TraceError("Error : " & myException.ToString)
        FinTrace(Me.GetType.ToString(), "CountLink")
        Throw myException
    Finally
        oQuery = Nothing
    End Try
    FinTrace(Me.GetType.ToString(), "CountLink", "iCountQuery")
    Return iCountQuery
End Function

''' <summary>
''' Returns True when any workbook name, after its second-sheet prefix is stripped and both sides
''' are lowered, equals the query table's name. With no workbook names, the loop does not run and
''' the result is False.
''' </summary>
Private Function RefNameOK(ByVal oWorkbook As Microsoft.Office.Interop.Excel.Workbook, ByVal oQuery As Microsoft.Office.Interop.Excel.QueryTable) As Boolean
    Dim oName As Microsoft.Office.Interop.Excel.Name = Nothing
    Dim sName As String
    DebutTrace(Me.GetType.ToString(), "RefNameOK")
    Try
        For i As Integer = 1 To oWorkbook.Names.Count
            oName = oWorkbook.Names.Item(i)
            sName = oName.Name.ToLower.Replace(Resources.GetStringValue("Name_Sheet_2").ToLower & "!", "")
            If sName = oQuery.Name.ToLower Then
                FinTrace(Me.GetType.ToString(), "RefNameOK", "True")
                Return True
            End If
        Next

    Catch wae As WindowsApplicationException
        FinTrace(Me.GetType.ToString(), "RefNameOK")
        Throw
    Catch ex As System.Exception
        Dim myException As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction RefNameOK du point : " & Me.GetType.ToString, ex)
        myException.ErrorNumber = enuExceptionNumber.AU4x5807_RefNameOK_Error
        Trace.TraceError("Error : " & myException.ToString)
        FinTrace(Me.GetType.ToString(), "RefNameOK")
        Throw myException
    Finally
        oName = Nothing
    End Try
    FinTrace(Me.GetType.ToString(), "RefNameOK", "False")
    Return False
End Function

#End Region

End Class
