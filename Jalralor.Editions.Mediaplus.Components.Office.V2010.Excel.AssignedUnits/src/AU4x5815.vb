' Runs one Excel exercise through its lifecycle phases: PreInit checks the application and saves
' the user's settings, Init copies the exercise workbook into a working folder and opens it
' maximised, and InitComplete adds two cell comments, sets the active cell and saves. PreTest
' checks that the application and workbook are ready for grading, Test scores 0 or 100 from the
' workbook's Final flag, and TestComplete closes files and restores the settings saved in PreInit.
' pioUserParameters carries those settings from PreInit to TestComplete. Each phase returns early
' with the first non-Ok ready state. Any exception that is not a WindowsApplicationException is
' wrapped in one that carries that phase's error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports ExcelInterop = Microsoft.Office.Interop.Excel

Friend Class AU4x5815
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers given to wrapped exceptions, one per phase, running consecutively from 2180366
    ''' for PreInit to 2180371 for TestComplete.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5815_PreInit_Error = 2180366
        AU4x5815_Init_Error = 2180367
        AU4x5815_InitComplete_Error = 2180368
        AU4x5815_PreTest_Error = 2180369
        AU4x5815_Test_Error = 2180370
        AU4x5815_TestComplete_Error = 2180371
    End Enum

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

#Region "Private:Declaration"

    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete; it
    ''' stays Nothing if PreInit returned before reaching that step.
    ''' </summary>
    Private pioUserParameters As UserParameters

    ''' <summary>
    ''' Wraps pioPaths; every phase reads its source, personal, template and per-Resources folders
    ''' through this property.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Public:PreInit"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreInit")
        Try
            ' Checks the application first; on a non-Ok state it returns at once, so CommonTasks
            ' and SaveParamUser never run and the base PreInit is skipped.
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
                Return oReadyState
            End If

            ' CommonTasks runs before the user's settings are captured, and the captured settings
            ' are kept for TestComplete to restore.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch oApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Throw
        Catch oException As Exception
            Dim oApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.[GetType]().ToString(), oException)
            oApplicationException.ErrorNumber = enuExceptionNumber.AU4x5815_PreInit_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Throw oApplicationException
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
        ' The base PreInit is reached only when validation returned Ok and no exception was
        ' raised.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Public:Init"
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oWorkbook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Init")
        Try
            ' The destination folder comes from Paths(Resources), and the same folder is used to
            ' open the copy here and to locate it again in PreTest.
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)
            ' Exactly one file pair is copied: the resource File_SourceName_1 from the source
            ' folder becomes File_DestinationName_1 in the destination folder.
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' Opens the copied file, not the source, because the full path joins the destination
            ' folder with the destination name.
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open _
                (System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            oWorkbook.Activate()
            If oWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If
            ' Receives the source path and the exercise folder resolved under the personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, _
                    System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch oApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
            Throw
        Catch oException As Exception
            Dim oApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString(), oException)
            oApplicationException.ErrorNumber = enuExceptionNumber.AU4x5815_Init_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
            Throw oApplicationException
        Finally
            ' Runs on success and on failure alike and drops the local references, including the
            ' one to the opened workbook.
            oWorkbook = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "Public:InitComplete"
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oWorkbook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "InitComplete")
        Try

            ' Relies on Init having activated the copied workbook; if another workbook became
            ' active in between, the comments and the save apply to that workbook instead.
            oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            Dim avalues(,) As Object, acomment(,) As Object
            ' Each row pairs a number with a cell address, 1 with L13 and 2 with J16. PreTest
            ' checks the same pairs through IsCommentOK, so a change here must be matched there.
            acomment = New Object(,) {{1, "L13"}, {2, "J16"}}
            Call My.Component.InitComplete.CreateComment(Resources, oWorkbook, acomment)

            ' Both rows, 1 and 2, point to A1 for ActiveCell.
            avalues = New Object(,) {{1, "A1"}, {2, "A1"}}
            Call My.Component.InitComplete.ActiveCell(Resources, oWorkbook, avalues)

            ' Saves the prepared state, the comments and the active cell, so it is on disk before
            ' the user works on the file.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch oApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw
        Catch oException As Exception
            Dim oApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString(), oException)
            oApplicationException.ErrorNumber = enuExceptionNumber.AU4x5815_InitComplete_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw oApplicationException
        Finally
            oWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Public:PreTest"
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState, oWorkbook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreTest")
        Try
            ' Each check below short-circuits. For example, if IsInEditMode is not Ok, that state
            ' is returned, GetWorkBook and the comment checks never run, and the base PreTest is
            ' not called.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If
            ' Brings the application forward once the common tasks pass and before the edit-mode
            ' check.
            My.Component.ApplicationManager.Activate()

            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If

            ' The workbook is looked up by the same full path Init opened, the Paths(Resources)
            ' folder joined with File_DestinationName_1. The checks that follow use the oWorkbook
            ' variable passed here.
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkbook, _
                              System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Checks the hidden state by file name rather than through oWorkbook.
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Verifies the comments InitComplete created, using the same number and cell pairs, 1
            ' with L13 and 2 with J16.
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 1, "L13")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 2, "J16")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return oReadyState
            End If

        Catch oApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw
        Catch oException As Exception
            Dim oApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.[GetType]().ToString(), oException)
            oApplicationException.ErrorNumber = enuExceptionNumber.AU4x5815_PreTest_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw oApplicationException
        Finally
            oWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
        ' The base PreTest is reached only after every check returned Ok.
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Public:Test"
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' The caller's result is replaced before anything else, so it is a fresh object even when
        ' a later step throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' Read before the Try block and the start trace, so an exception from this call is not
        ' wrapped with the Test error number.
        Dim oWorkbook As ExcelInterop.Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Test")
        Try
            ' Grading depends on the workbook's Final flag alone. When it is False the score is 0
            ' with the Html_Response_A message; when it is True the score is 100 with the
            ' well-done message.
            If oWorkbook.Final = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_A")
                ' Returns Ok even for a score of 0, because the ready state reports that the phase
                ' ran, not whether the user succeeded.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If
        Catch oApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw
        Catch oException As Exception
            Dim oApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.[GetType]().ToString(), oException)
            oApplicationException.ErrorNumber = enuExceptionNumber.AU4x5815_Test_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw oApplicationException
        Finally
            oWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Ok")
        ' Builds the Ok state directly instead of calling the base Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "Public:TestComplete"
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "TestComplete")
        Try
            ' On a non-Ok state, a state of None first triggers closing every file in the exercise
            ' and template folders. If that close fails, its state is returned; otherwise the
            ' original state is. For example, None with a successful close returns None.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadystateForClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    If oReadystateForClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                        Return oReadystateForClose
                    End If
                End If
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Reuses the PreTest edit-mode check, since files cannot be closed while a cell is
            ' being edited.
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Closes the working file identified by 1; its outcome is not checked.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Restores the settings captured in PreInit after the other files are closed and
            ' before the folders are cleared.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' The final step closes any file still open from the exercise or template folders.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), _
                            Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return oReadyState
            End If

        Catch oApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw
        Catch oException As Exception
            ' Unlike the other phases, this one has no Finally block, so it holds no workbook
            ' reference to release.
            Dim oApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.[GetType]().ToString(), oException)
            oApplicationException.ErrorNumber = enuExceptionNumber.AU4x5815_TestComplete_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw oApplicationException
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
        ' The base TestComplete is reached only after every step above succeeded.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
