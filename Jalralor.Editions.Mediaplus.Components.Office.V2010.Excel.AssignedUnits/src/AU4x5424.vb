' Sets up one Excel exercise and grades it: the exercise workbook is copied into a working folder,
' opened, given a comment and a start cell, and later scored on whether a named picture on the
' first sheet has been rotated to 270. The phases depend on each other's effects. PreInit saves
' user parameters into a field that TestComplete restores, and Init opens the workbook that
' InitComplete and Test then read as the active workbook. Every phase brackets its work with
' DebutTrace and FinTrace, and the phases that run checks return the first non-Ok ReadyState they
' get. A WindowsApplicationException is rethrown unchanged, while any other exception is wrapped
' in one that carries that phase's number from enuExceptionNumber.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.TraceHelp
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.ApplicationManager
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.My.Resources
Imports EEMC = Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel
Imports EEMCA = Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits
Imports EEMCAT = Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports System.IO
Imports System.Object
Imports EEMCO = Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component
Imports EEMCX = Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel
Imports Microsoft.Office.Interop

Friend Class AU4x5424
    Inherits AssignedUnitModel

#Region "Constructor"

#Region "Variable globales"

    ''' <summary>
    ''' Only PreInit sets this field, and TestComplete hands it to RestoreParamUser. It stays
    ''' Nothing if PreInit returned early or was never run on this instance.
    ''' </summary>
    Private pioUserParameters As EEMCAT.UserParameters


#End Region


#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid As System.Guid

        Get

        End Get
    End Property


    ''' <summary>
    ''' Shadows the base Paths member with a read/write property over the inherited pioPaths field.
    ''' Paths(Resources) and Paths.TemplateFolder(Resources) in this class go through this property.
    ''' </summary>
    Protected Shadows Property Paths() As EEMCO.Paths
        Get
            Return pioPaths
        End Get
        Set(value As EEMCO.Paths)
            pioPaths = value
        End Set
    End Property
#End Region
#Region "Methods Life Cycle"

#Region "PreInit"
    ''' <summary>
    ''' Validates the environment, runs shared setup for the Excel process and captures the user
    ''' parameters. A non-Ok validity state is returned as it is; success ends with the base PreInit
    ''' state.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim lrdReadyState As AssignedUnit.ReadyState
            'check OS et Office est ok
            lrdReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state skips the common tasks and the saving of user parameters, so
            ' pioUserParameters stays unset for TestComplete.
            If lrdReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return lrdReadyState
            End If
            ' The shared pre-initialisation tasks get the Excel process name from Resources, and
            ' they run before the user parameters are captured.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'save user parameters
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is only
            ' traced out and rethrown with Throw, which keeps the original stack. The other phases
            ' follow the same pattern.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim ex1 As WindowsApplicationException
            ' Any other exception becomes the InnerException of a new WindowsApplicationException
            ' numbered AU4x5424_PreInit_Error. That exception is logged through Trace before it is
            ' thrown.
            ex1 = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            ex1.ErrorNumber = enuExceptionNumber.AU4x5424_PreInit_Error
            Trace.TraceError("Error : " & ex1.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex1
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Copies the exercise file from the source folder into the working folder and opens the copy
    ''' in the Excel instance held by My.Component.ApplicationManager. It then runs the shared final
    ''' init tasks.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lcfiSourceFileInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim lcfoFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Dim lcwbCurrentWorksheet As Microsoft.Office.Interop.Excel.Workbook = Nothing
        DebutTrace(Me.GetType.ToString, "Init")
        Try

            ''Create object for copy file 
            lcfoFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            'Set FolderInfos infos
            lcfoFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination is the folder that Paths gives for these Resources. PreTest and
            ' TestComplete compute the same folder the same way, so all three must agree.
            lcfoFolderInfos.DestinationFolder = Paths(Resources)

            ''Set file infos in FileInfoList
            lcfiSourceFileInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue(AssignedUnits.enuVariablesName.File_SourceName_1.ToString), Resources.GetStringValue(AssignedUnits.enuVariablesName.File_DestinationName_1.ToString))
            ' Only one file pair is copied: the File_SourceName_1 resource name is copied under
            ' the File_DestinationName_1 name in the destination folder.
            lcfoFolderInfos.FileInfosList.Add(lcfiSourceFileInfo)

            ''Copy File
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(lcfoFolderInfos)

            ' The copy is opened by joining the destination folder with the same
            ' File_DestinationName_1 value used for the copy. GetFullPath turns a relative folder
            ' into an absolute path.
            lcwbCurrentWorksheet = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(lcfoFolderInfos.DestinationFolder, Resources.GetStringValue(AssignedUnits.enuVariablesName.File_DestinationName_1.ToString))))

            ' Activating the opened workbook makes it the ActiveWorkbook that InitComplete and
            ' Test read later, and its window the ActiveWindow that is maximised below.
            lcwbCurrentWorksheet.Activate()

            If lcwbCurrentWorksheet IsNot Nothing Then
                'Maximiser la fenetre du classeur EXCEL
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            End If
            ' The final tasks receive the source folder and the exercise folder, built as
            ' Resources.JalralorExerciseFolder under the user's personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ex1 As WindowsApplicationException
            ex1 = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            ex1.ErrorNumber = enuExceptionNumber.AU4x5424_Init_Error
            Trace.TraceError(String.Concat("Error : ", ex1.ToString))
            FinTrace(Me.GetType.ToString, "Init")
            Throw ex1
        Finally
            ' The locals are cleared whether Init succeeds or throws.
            lcwbCurrentWorksheet = Nothing
            lcfiSourceFileInfo = Nothing
            lcfoFolderInfos = Nothing
        End Try



        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function


#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Prepares the opened workbook by placing a comment and setting the active cell. It then saves
    ''' the workbook, so the user starts from this prepared state.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lcwbCurrentWorksheet As Microsoft.Office.Interop.Excel.Workbook = Nothing

        DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Both arrays are 1 by 2 (bounds 0 and 1), and row 0 holds the value 1 and a cell
            ' address, as in {1, "K9"}. Despite the names, lobjCell feeds CreateComment and
            ' lobjComment feeds ActiveCell.
            Dim lobjCell(,), lobjComment(,) As Object
            'Pick up current file
            lcwbCurrentWorksheet = My.Component.ApplicationManager.Application.ActiveWorkbook
            'Set comment
            lobjCell = New Object(0, 1) {{1, "K9"}}
            ' The pair 1 and "K9" matches what PreTest passes to IsCommentOK, so the two must be
            ' changed together.
            My.Component.InitComplete.CreateComment(Resources, lcwbCurrentWorksheet, lobjCell)
            'Set Active Cell
            lobjComment = New Object(0, 1) {{1, "G2"}}
            ' The pair 1 and "G2" is passed for the active-cell setting.
            My.Component.InitComplete.ActiveCell(Resources, lcwbCurrentWorksheet, lobjComment)
            'Save Works
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex1 As WindowsApplicationException
            ex1 = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            ex1.ErrorNumber = enuExceptionNumber.AU4x5424_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", ex1.ToString))
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex1
        Finally
            ' Only the workbook reference is cleared here. The save above goes to ActiveWorkbook,
            ' which is the same workbook only while it stays active.
            lcwbCurrentWorksheet = Nothing
        End Try


        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region "Pretest"

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok state. Because of that order,
    ''' the sheet, comment, text box and picture checks only run once the workbook has passed the
    ''' find, hidden and active checks. If every check passes, the method falls through to the base
    ''' PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim lrdReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lcwb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

            'Do common pretest tasks :
            lrdReadyState = My.Component.PreTest.CommonTasks(Resources)
            If lrdReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lrdReadyState
            End If

            ' Activate the Application
            My.Component.ApplicationManager.Activate()

            'check edit mode
            lrdReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' The workbook checks below run only after this edit-mode check, made once the
            ' application is activated, reports Ok.
            If lrdReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lrdReadyState
            End If

            'Get the workbook
            lrdReadyState = My.Component.PreTest.GetWorkBook(Resources, lcwb, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue(EEMCA.enuVariablesName.File_DestinationName_1.ToString))))

            ' lcwb goes to GetWorkBook together with the full path of the copied file, built the
            ' same way as in Init. The checks that follow receive lcwb as it stands after that
            ' call.
            If lrdReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lrdReadyState
            End If
            'check if the file is hide windows
            lrdReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue(EEMCA.enuVariablesName.File_DestinationName_1.ToString))
            ' The hidden-window check finds the workbook by its destination file name, not through
            ' lcwb.
            If lrdReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lrdReadyState
            End If
            'check is the file is active
            lrdReadyState = My.Component.PreTest.IsWorkBookActive(Resources, lcwb)
            If lrdReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lrdReadyState
            End If
            'Check the number of the sheet after finish the exercice
            lrdReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, lcwb)
            ' The sheet count is checked before the sheet names, so a wrong count is reported
            ' ahead of a name mismatch.
            If lrdReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lrdReadyState
            End If

            'Check the sheet name 
            lrdReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, lcwb)
            If lrdReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lrdReadyState
            End If

            'Check if the comment has been add in the good cell
            lrdReadyState = My.Component.PreTest.IsCommentOK(Resources, lcwb, 1, "K9")
            ' Sheet 1, cell K9 is where InitComplete created the comment.
            If lrdReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lrdReadyState
            End If
            'Check if the text has been insert in the correct textbutton
            lrdReadyState = My.Component.PreTest.IsTextBoxOK(Resources, lcwb, 1)
            If lrdReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lrdReadyState
            End If

            ' Test reads the named picture from sheet 1 and throws if Shapes.Item finds no shape
            ' with that name, so this check runs before Test.
            lrdReadyState = My.Component.PreTest.IsPictureOK(Resources, lcwb, 1)
            If lrdReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lrdReadyState
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ex1 As WindowsApplicationException
            ex1 = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            ex1.ErrorNumber = enuExceptionNumber.AU4x5424_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", ex1.ToString))
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex1
        Finally
            ' Clearing lcwb only drops this method's reference. It runs on every exit, including
            ' the early returns.
            lcwb = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' result is always replaced with a new Result. The score is 100 only when the named picture on
    ''' the first sheet has a Rotation of exactly 270; otherwise it is 0 with response A.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lcwbCurrentWorksheet As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim lcwsWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim lcshPicture As Microsoft.Office.Interop.Excel.Shape = Nothing

        ''Set New Result 
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ''Pick up current file
        lcwbCurrentWorksheet = My.Component.ApplicationManager.Application.ActiveWorkbook


        ' The active workbook is read above, before the trace and outside the Try. A failure in
        ' that read therefore leaves without the AU4x5424_Test_Error wrapping.
        DebutTrace(Me.GetType.ToString, "Test")
        Try
            'Pick up current Worksheet 
            lcwsWorksheet = lcwbCurrentWorksheet.Sheets(1)

            ' The shape name comes from the Var_PictureName resource. If no shape on sheet 1 has
            ' that name, Shapes.Item throws and the error is wrapped below as AU4x5424_Test_Error.
            lcshPicture = lcwsWorksheet.Shapes.Item(Resources.GetStringValue(AssignedUnits.enuVariablesName.Var_PictureName.ToString))

            ' Rotation is compared exactly: 270 scores 100, while 90, 0 or even 269.9 scores 0.
            If lcshPicture.Rotation <> 270 Then
                ''nullify note
                result.Score = 0
                result.Message = Resources.GetStringValue(AssignedUnits.enuHtmlResponse.Html_Response_A.ToString)
                FinTrace(Me.GetType.ToString, "Test", AssignedUnits.enuHtmlResponse.Html_Response_A.ToString)

                ' A wrong answer is still a completed test, so Ok is returned with score
                ' 0; only exceptions report a failed test. The Finally block still runs on
                ' this early return.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else

                ' The pass case leaves the Try and reaches the Ok return after the Finally, not
                ' the base Test.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ex1 As WindowsApplicationException
            ex1 = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            ex1.ErrorNumber = enuExceptionNumber.AU4x5424_Test_Error

            Trace.TraceError("Error : " & ex1.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw ex1
        Finally
            lcwbCurrentWorksheet = Nothing
            lcwsWorksheet = Nothing
            lcshPicture = Nothing
        End Try
        ' FinTrace records "Ok" here, while the failing branch records the name of response A.
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Tidies up after grading, in order: common tasks, edit-mode check, closing the working file
    ''' and any other open files, restoring the user parameters saved in PreInit, and closing the
    ''' files in the exercise folders. It stops at the first non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lrdReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Common tasks
            lrdReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Any non-Ok state from the common tasks ends the method before the working file is
            ' closed or the user parameters are restored.
            If lrdReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If lrdReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' When the common tasks report None, the exercise-folder files are
                    ' still closed before returning; if that close fails, its state is
                    ' returned instead of None.
                    Dim lrdCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If lrdCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lrdCloseReadyState
                    End If
                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return lrdReadyState
            End If

            'check edit mode
            lrdReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' This reuses the PreTest edit-mode check. A non-Ok state here leaves the files open
            ' and the parameters unrestored.
            If lrdReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return lrdReadyState
            End If
            'Close Working files
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Close all other open files
            lrdReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The working-file close above is called as a statement and no state from it is
            ' checked. Only CloseOtherFiles can stop the sequence at this point.
            If lrdReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return lrdReadyState
            End If

            'restore user parameters
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
            'close all files in the exercise folders
            lrdReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The user parameters were restored just above from pioUserParameters. The folder
            ' close uses the same folder and template folder as the None branch.
            If lrdReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return lrdReadyState
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex1 As WindowsApplicationException
            ex1 = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            ex1.ErrorNumber = enuExceptionNumber.AU4x5424_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", ex1.ToString))
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex1
        End Try
        ' There is no Finally here, because this method holds no local Excel objects to clear.
        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#End Region

#Region "Enum"

    ''' <summary>
    ''' Gives one error number to each life-cycle phase, 2180058 to 2180063 in phase order. The
    ''' number is set on the wrapping WindowsApplicationException, so a log shows which phase
    ''' failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x5424_PreInit_Error = 2180058
        AU4x5424_Init_Error = 2180059
        AU4x5424_InitComplete_Error = 2180060
        AU4x5424_PreTest_Error = 2180061
        AU4x5424_Test_Error = 2180062
        AU4x5424_TestComplete_Error = 2180063
    End Enum

#End Region

End Class
