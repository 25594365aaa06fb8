' Runs one Excel exercise through its phases. It copies a source workbook and opens the copy, adds
' comments to it, checks the state of the workbook, scores the zoom of the active window, and then
' closes everything and restores the user's settings. PreInit stores user parameters in
' pioUserParameters and TestComplete hands them back, so PreInit must run before TestComplete.
' InitComplete and Test act on the active workbook, so they rely on Init having opened and
' activated the copy. Each phase stops at the first ReadyState that is not Ok and returns it. Only
' a phase that passes every check ends by returning the base class's result for that phase.
Imports Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base


Friend Class AU4x5203
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Gives each phase its own ErrorNumber, set only on exceptions that phase wraps in its generic
    ''' catch; a WindowsApplicationException thrown inside a phase passes through with its own
    ''' number.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5203_PreInit_Error = 2179495
        AU4x5203_Init_Error = 2179497
        AU4x5203_InitComplete_Error = 2179499
        AU4x5203_PreTest_Error = 2179501
        AU4x5203_Test_Error = 2179503
        AU4x5203_TestComplete_Error = 2179505
    End Enum

    ''' <summary>
    ''' Set by SaveParamUser in PreInit and read by RestoreParamUser in TestComplete; it stays
    ''' Nothing if PreInit exited early or was never called.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Shadows hides the base member behind the component-specific Paths type. Both accessors read
    ''' or write pioPaths directly without checks, so a missing value only shows up when a phase
    ''' reads SourceFilePath, Item or another member.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "PHASES"


#Region "PREINIT"

    ''' <summary>
    ''' The IsValidApplication result is returned only when it is not Ok, and in that case nothing
    ''' else runs. On success it is replaced by MyBase.PreInit, which runs after the common tasks
    ''' and the parameter save.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            'on verifie que le controleur est valide
            PreInit = My.Component.PreInit.IsValidApplication(Resources)

            If PreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Exit Function
            End If
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' The saved parameters are tied to the source file path; TestComplete passes the same
            ' Paths.SourceFilePath back when restoring them.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.AU4x5203_PreInit_Error
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw ex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        PreInit = MyBase.PreInit()
    End Function
#End Region

#Region "INIT"

    ''' <summary>
    ''' Copies the exercise file from the source folder into the destination folder, opens the copy
    ''' in the Excel instance held by ApplicationManager, maximizes its window, then runs the final
    ''' tasks before the base Init.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim mioSourceFileInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim mioFolderInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim mioWorkBook As Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            mioFolderInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            mioFolderInfo.SourceFolder = Paths.SourceFilePath
            ' PreTest and TestComplete also call Paths.Item(Resources), so all three phases point
            ' at the same destination folder.
            mioFolderInfo.DestinationFolder = Paths.Item(Resources)

            ' One FileInfos pairs the resource source name with the resource destination name, so
            ' the copy can carry a different file name from its source.
            mioSourceFileInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            mioFolderInfo.FileInfosList.Add(mioSourceFileInfo)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(mioFolderInfo)

            ' The path is built from the destination folder and destination name, so the workbook
            ' opened is the copy, and the source file stays untouched.
            mioWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(mioFolderInfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            mioWorkBook.Activate()

            If Not mioWorkBook Is Nothing Then
                ' Activate was just called on the opened workbook, so the window maximized here is
                ' that workbook's window.
                With My.Component.ApplicationManager.Application.ActiveWindow
                    .WindowState = XlWindowState.xlMaximized
                End With
            End If

            ' FinalTasks receives the source path and the full path of the exercise folder under
            ' the personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.AU4x5203_Init_Error
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw ex
        Finally
            ' Runs on success and on failure, dropping the local references to the workbook and to
            ' the copy descriptors.
            mioWorkBook = Nothing
            mioSourceFileInfo = Nothing
            mioFolderInfo = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Init = MyBase.Init()
    End Function

#End Region

#Region "INITCOMPLETE"

    ''' <summary>
    ''' Adds comments and sets the active cells in the workbook that Init left active, then saves it
    ''' before the base InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim mioWorkBook As Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' ActiveWorkbook is read at this point. If another workbook became active after Init,
            ' the comments and cell choices go to that workbook instead.
            mioWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            Dim myCellAndComment(,) As Object
            ' ReDim(5 - 1, 2 - 1) gives bounds 0..4 and 0..1, so there are five rows of two
            ' columns. Each row pairs a number with a cell address: (1, L11), (1, E13), (2, D11),
            ' (3, D11), (4, D11). PreTest later checks exactly these five pairs with IsCommentOK.
            ReDim myCellAndComment(5 - 1, 2 - 1)
            myCellAndComment(0, 0) = 1
            myCellAndComment(0, 1) = "L11"
            myCellAndComment(1, 0) = 1
            myCellAndComment(1, 1) = "E13"
            myCellAndComment(2, 0) = 2
            myCellAndComment(2, 1) = "D11"
            myCellAndComment(3, 0) = 3
            myCellAndComment(3, 1) = "D11"
            myCellAndComment(4, 0) = 4
            myCellAndComment(4, 1) = "D11"
            My.Component.InitComplete.CreateComment(Resources, mioWorkBook, myCellAndComment)

            Dim myCellActive(,) As Object
            ' Four rows, each pairing a number with A1, listed from 4 down to 1 and passed
            ' together to ActiveCell.
            ReDim myCellActive(4 - 1, 2 - 1)
            myCellActive(0, 0) = 4
            myCellActive(0, 1) = "A1"
            myCellActive(1, 0) = 3
            myCellActive(1, 1) = "A1"
            myCellActive(2, 0) = 2
            myCellActive(2, 1) = "A1"
            myCellActive(3, 0) = 1
            myCellActive(3, 1) = "A1"
            My.Component.InitComplete.ActiveCell(Resources, mioWorkBook, myCellActive)

            'Sauvegarde
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.AU4x5203_InitComplete_Error
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw ex
        Finally
            mioWorkBook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        InitComplete = MyBase.InitComplete()
    End Function

#End Region

#Region "PRETEST"

    ''' <summary>
    ''' Runs a fixed chain of checks on the application and the copied workbook. The first check
    ''' that does not return Ok ends the method with that state, and MyBase.PreTest is reached only
    ''' when every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim mioWorkbook As Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            PreTest = My.Component.PreTest.CommonTasks(Resources)

            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If

            ' Brings the application forward after the common tasks and before the edit-mode
            ' check.
            My.Component.ApplicationManager.Activate()

            PreTest = My.Component.PreTest.IsInEditMode(Resources)

            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If


            ' vérification que le classseur attendu est bien ouverte en mode édition
            PreTest = My.Component.PreTest.GetWorkBook(Resources, mioWorkbook, IO.Path.GetFullPath(IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            ' GetWorkBook was given the full path built the same way Init built it, so it looks
            ' for the opened copy. The checks below all receive mioWorkbook and so depend on this
            ' call having set it.
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If

            ' vérification que le fichier n'est pas masqué
            PreTest = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))

            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If

            ' Runs after the check on the hidden state of the workbook, which identified the file
            ' by destination name only, not by full path.
            PreTest = My.Component.PreTest.IsWorkBookActive(Resources, mioWorkbook)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If


            PreTest = My.Component.PreTest.IsSheetNumberOK(Resources, mioWorkbook)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If
            PreTest = My.Component.PreTest.IsSheetsNameOK(Resources, mioWorkbook)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If

            ' Checks the same five pairs that InitComplete created, in a different order (E13
            ' before L11). The first comment that fails stops the chain.
            PreTest = My.Component.PreTest.IsCommentOK(Resources, mioWorkbook, 1, "E13")
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If
            PreTest = My.Component.PreTest.IsCommentOK(Resources, mioWorkbook, 1, "L11")
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If
            PreTest = My.Component.PreTest.IsCommentOK(Resources, mioWorkbook, 2, "D11")
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If
            PreTest = My.Component.PreTest.IsCommentOK(Resources, mioWorkbook, 3, "D11")
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If
            PreTest = My.Component.PreTest.IsCommentOK(Resources, mioWorkbook, 4, "D11")
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If

            ' The view and window caption checks run last, after all the checks on the workbook's
            ' contents.
            PreTest = My.Component.PreTest.IsNormalView(Resources)

            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If


            PreTest = My.Component.PreTest.IsCaptionWindowCorrect(Resources)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.AU4x5203_PreTest_Error
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw ex
        Finally
            mioWorkbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        PreTest = MyBase.PreTest()
    End Function

#End Region

#Region "TEST"
    ''' <summary>
    ''' Scores the exercise by comparing the active window's zoom with a resource value. Both
    ''' outcomes return Ok; the score and message carry the verdict, and MyBase.Test is never
    ''' called.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim mioWorkbook As Workbook = Nothing

        ' The caller's result is replaced with a new object before anything else, so any value
        ' passed in is discarded.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        mioWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            ' The comparison is on text. A zoom of 100 passes only if Var_ZoomValue holds exactly
            ' "100", so a value such as "100.0" would not match.
            If My.Component.ApplicationManager.Application.ActiveWindow.Zoom.ToString = Resources.GetStringValue("Var_ZoomValue") Then
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            Else
                ' A mismatch is a normal scored outcome of 0 with the Html_Response_A message, not
                ' an error. It returns early only so that the trace records which response was
                ' given.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.AU4x5203_Test_Error
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw ex
        Finally
            mioWorkbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TESTCOMPLETE"
    ''' <summary>
    ''' Closes the exercise files, restores the user parameters saved in PreInit, and sweeps the
    ''' exercise folders, before calling the base TestComplete.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            TestComplete = My.Component.TestComplete.CommonTasks(Resources)
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks returns None, the exercise folders are swept anyway. If that
                ' sweep fails, its state is returned; otherwise the method falls through to return
                ' None from CommonTasks.
                If TestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ReadyState As AssignedUnit.ReadyState
                    ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return ReadyState
                    End If

                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Exit Function
            End If

            ' Uses the same edit-mode check as PreTest; if it is not Ok, no files are closed and
            ' the parameters are not restored.
            TestComplete = My.Component.PreTest.IsInEditMode(Resources)
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Exit Function
            End If

            ' The working file is closed without its result being checked, so the method carries
            ' on to close the other files either way.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            TestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Exit Function
            End If

            ' Restores the parameters after the working and other files are closed and before the
            ' final sweep. It receives pioUserParameters, which is Nothing if PreInit never saved
            ' them.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Runs the same sweep as the None branch above, using the same folders that Init used.
            TestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Exit Function
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, e)
            ex.ErrorNumber = enuExceptionNumber.AU4x5203_TestComplete_Error
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw ex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only when every step returned Ok, so the base result replaces the states kept
        ' from those steps.
        TestComplete = MyBase.TestComplete()
    End Function
#End Region

#End Region
End Class
