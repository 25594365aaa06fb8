' Runs one graded Excel exercise as a series of lifecycle phases that the base model calls in
' turn. PreInit checks the application and saves the user's settings, and Init copies the source
' workbook into the exercise folder and opens the copy maximized. InitComplete places a comment
' and an active cell in that workbook and saves it, and PreTest runs a chain of checks on it. Test
' grades the learner by the name of the current selection, and TestComplete closes files and
' restores the saved settings. Each phase traces its start and end, rethrows
' WindowsApplicationException unchanged, and wraps any other exception with its own error number.
Imports Jalralor.Editions
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

Friend Class AU4x5403
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Set by PreInit and read back by TestComplete's RestoreParamUser. It stays Nothing if PreInit
    ''' returned early at the validity check or was never called.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region " Exception numbers "

    ''' <summary>
    ''' One error number per lifecycle phase, attached to exceptions that phase wraps so the failing
    ''' phase can be told apart.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5403_PreInit_Error = 2179772
        AU4x5403_Init_Error = 2179773
        AU4x5403_InitComplete_Error = 2179774
        AU4x5403_PreTest_Error = 2179775
        AU4x5403_Test_Error = 2179776
        AU4x5403_TestComplete_Error = 2179777
    End Enum

#End Region

    ''' <summary>
    ''' Retourne l'identifiant Guid de la correction
    ''' </summary>
    ''' <date>16/03/2011</date>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    '''     Surcharche de la propriete Paths
    ''' </summary>
    ''' <date>21/12/2010</date>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows the base property to expose the shared pioPaths field as Component.Paths.
            ' DirectCast throws InvalidCastException if the stored object is not a Component.Paths
            ' or a type derived from it.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Pre - Initialisation de la classe
    ''' </summary>
    ''' <date>24/01/2011</date>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' An invalid application returns here, before the common tasks and before the settings
            ' are saved, so pioUserParameters is left unset.
            Dim omdlReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If omdlReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return omdlReadyState
            End If

            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' The saved settings survive in the field until TestComplete restores them with the
            ' same source path.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch WindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack and avoids wrapping an exception that already
            ' carries an error number.
            Throw
        Catch Exception As Exception
            Dim omException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Exception)
            omException.ErrorNumber = enuExceptionNumber.AU4x5403_PreInit_Error
            Trace.TraceError("Error : " & omException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw omException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is reached only when every step above succeeded.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Initialisation de l'exercice
    ''' </summary>
    ''' <date>24/01/2011</date>
    Public Overrides Function Init() As ReadyState
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim opiWorkBooks As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' Describes a single copy, from the source folder to the folder given by
            ' Paths(Resources), under the resource destination name. PreTest later looks for the
            ' workbook at that same folder and name.
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            oFolderInfos.SourceFolder() = Paths.SourceFilePath
            oFolderInfos.DestinationFolder() = Paths(Resources)
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' Opens the copy, not the source, so the learner's edits leave the source file
            ' unchanged. The path is built from the same folder and name key used for the copy.
            opiWorkBooks = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            opiWorkBooks.Activate()

            If opiWorkBooks IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If


            ' Runs after the workbook is open, passing the source path and the exercise folder
            ' under the personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch WindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch Exception As Exception
            Dim omException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Exception)
            omException.ErrorNumber = enuExceptionNumber.AU4x5403_Init_Error
            Trace.TraceError("Error : " & omException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw omException
        Finally

            ' Only the local references are cleared. The workbook is not closed, so it stays open
            ' for the learner.
            opiWorkBooks = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Post initialisation de l'exercice
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim opiWorkbooks As Microsoft.Office.Interop.Excel.Workbook = Nothing


        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' The inner Try wraps errors with the InitComplete number. The outer Finally still
            ' clears the workbook reference whether the inner block returns or throws.
            Try
                ' Relies on Init having activated the copied workbook, so ActiveWorkbook is that
                ' copy.
                opiWorkbooks = My.Component.ApplicationManager.Application.ActiveWorkbook

                ' A one-row, two-column array: column 0 holds 1 and column 1 the cell address K9.
                ' PreTest checks the same pair with IsCommentOK(…, 1, "K9"), so the two places
                ' must change together.
                Dim commentaires(0, 1) As Object
                commentaires(0, 0) = 1
                commentaires(0, 1) = "K9"

                My.Component.InitComplete.CreateComment(Resources, opiWorkbooks, commentaires)

                ' Same one-row layout, here giving the cell G2 for ActiveCell.
                Dim count(0, 1) As Object
                count(0, 0) = 1
                count(0, 1) = "G2"

                My.Component.InitComplete.ActiveCell(Resources, opiWorkbooks, count)

                ' Saves so the comment and the active cell are stored in the workbook that PreTest
                ' later inspects.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            Catch WindowsApplicationException As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw
            Catch Exception As Exception
                Dim omException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Exception)
                omException.ErrorNumber = enuExceptionNumber.AU4x5403_InitComplete_Error
                Trace.TraceError("Error : " & omException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw omException
            End Try

        Finally
            opiWorkbooks = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Pré - test de l'exercice
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim omdlReadyState As ReadyState
        Dim opiWorkbooks As Microsoft.Office.Interop.Excel.Workbook = Nothing


        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Each check below short-circuits: the first state that is not Ok is returned and the
            ' remaining checks are skipped, so their order sets which problem gets reported.
            omdlReadyState = My.Component.PreTest.CommonTasks(Resources)
            If omdlReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return omdlReadyState

            Else

                ' Brings the application forward before the edit-mode check and the workbook
                ' checks.
                My.Component.ApplicationManager.Activate()

                omdlReadyState = My.Component.PreTest.IsInEditMode(Resources)
                If omdlReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return omdlReadyState
                End If

                ' Looks for the workbook at the same folder and destination name that Init used
                ' for the copy. The later checks take opiWorkbooks after this call.
                omdlReadyState = My.Component.PreTest.GetWorkBook(Resources, opiWorkbooks, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
                If omdlReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return omdlReadyState
                End If

                omdlReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
                If omdlReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return omdlReadyState
                End If

                omdlReadyState = My.Component.PreTest.IsWorkBookActive(Resources, opiWorkbooks)
                If omdlReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return omdlReadyState
                End If

                omdlReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, opiWorkbooks)
                If omdlReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return omdlReadyState
                End If

                omdlReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, opiWorkbooks)
                If omdlReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return omdlReadyState
                End If

                ' Must stay in sync with the comment that InitComplete creates.
                omdlReadyState = My.Component.PreTest.IsCommentOK(Resources, opiWorkbooks, 1, "K9")
                If omdlReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return omdlReadyState
                End If

                ' Checks for a chart, passing the same number 1 that is used in the comment check.
                omdlReadyState = My.Component.PreTest.IsChartOK(Resources, opiWorkbooks, 1)
                If omdlReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return omdlReadyState
                End If

            End If
        Catch WindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Exception As Exception
            Dim omException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Exception)
            omException.ErrorNumber = enuExceptionNumber.AU4x5403_PreTest_Error
            Trace.TraceError("Error : " & omException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw omException
        Finally

            opiWorkbooks = Nothing

        End Try

        ' Reached only when the common tasks returned Ok and every check passed.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Test de l'exercice
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim Selection As Object = Nothing
        Dim ob As Object = Nothing

        ' The result is replaced on entry, so the caller gets a fresh object even when a later
        ' step throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            Try
                ' Reads Name by late-bound reflection on whatever object is currently selected. If
                ' the selection has no readable Name or the access fails, the learner scores 0 and
                ' the method still returns Ok, so a wrong selection counts as a graded answer, not
                ' an error.
                Selection = My.Component.ApplicationManager.Application.Selection
                ob = Selection.GetType.InvokeMember("Name", System.Reflection.BindingFlags.GetProperty, Nothing, Selection, Nothing)
            Catch Exception As Exception
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End Try

            ' Compares against the expected name from resources. If the property returned Nothing,
            ' ob.ToString would throw, and the outer handler would wrap it as a Test error.
            If ob.ToString <> Resources.GetStringValue("Var_SerieSelect") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' Scoring is all or nothing: 100 on a match, 0 otherwise.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch WindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch Exception As Exception
            Dim omException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, Exception)
            omException.ErrorNumber = enuExceptionNumber.AU4x5403_Test_Error
            Trace.TraceError("Error : " & omException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw omException
        Finally


            Selection = Nothing
            ob = Nothing

        End Try

        ' Returns Ok for every graded outcome. The ReadyState reports whether the phase ran, while
        ' result.Score carries the verdict.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Post - test de l'exercice
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' As in PreTest, every non-Ok state ends the phase at once, so later closing steps are
            ' skipped.
            Dim omdlReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If omdlReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only for None, files in the exercise and template folders are closed
                ' before the original state is returned. If that closing itself fails, its
                ' state is returned instead.
                If omdlReadyState.ReadyState = ReadyState.EnuReadyState.None Then

                    ' Closes files in both the exercise folder and the template folder given by
                    ' Paths.
                    Dim omdlReadyStateScreenSaver As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If omdlReadyStateScreenSaver.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return omdlReadyStateScreenSaver
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return omdlReadyState
            End If

            ' Reuses PreTest's edit-mode check so that no file is closed while it fails.
            omdlReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If omdlReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return omdlReadyState
            End If


            ' The state of this call is not checked, unlike CloseOtherFiles below.
            My.Component.TestComplete.CloseWorkingFile(Resources)

            omdlReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If omdlReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return omdlReadyState
            End If

            ' Restores the settings saved in PreInit, using the same source path that PreInit
            ' used.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' The final sweep of the exercise and template folders, done after the settings are
            ' restored.
            omdlReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If omdlReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return omdlReadyState
            End If


        Catch WindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch Exception As Exception
            Dim omException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Exception)
            omException.ErrorNumber = enuExceptionNumber.AU4x5403_TestComplete_Error
            Trace.TraceError("Error : " & omException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw omException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after every closing step and the restore have returned Ok.
        Return MyBase.TestComplete

    End Function

End Class
