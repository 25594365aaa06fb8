' Runs one graded Excel exercise through a fixed lifecycle of phases. PreInit checks the
' application and saves the user's parameters. Init copies the exercise workbook into the
' student's folder, opens the copy and maximizes its window, and InitComplete adds a comment at K9
' and selects G2 on sheet 1, then saves. PreTest runs a chain of checks, and Test scores 0 or 100
' from the text-effect preset of a named shape on sheet 1. TestComplete closes the files and
' restores the parameters that PreInit saved in pioUserParameters. In every phase, a
' WindowsApplicationException raised inside the Try block is rethrown unchanged, and any other
' exception is wrapped with that phase's error number.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.IO

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel

Friend Class AU4x5419
    Inherits AssignedUnitModel

#Region "Attributs Privé"
    ''' <summary>
    ''' Set by PreInit from SaveParamUser and handed back to RestoreParamUser in TestComplete. If
    ''' PreInit returns early on a non-Ok state, it is never assigned and TestComplete passes
    ''' Nothing on.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Les Guid d'Assigned Unit"

    ''' <summary>Obtient le Guid de l'assigned unit (peut-être à null)</summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Nothing converted to the Guid structure gives its default value, so callers receive
            ' a Guid value rather than a null reference.
            Return Nothing
        End Get
    End Property
#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Gives the inherited pioPaths field this component's Paths type through CType, which throws
    ''' InvalidCastException if the field holds an unrelated type. The setter writes that same
    ''' field, so base-class code sees the same object.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' One consecutive code per lifecycle phase, set on the wrapping exception so that a logged
    ''' error identifies which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x5419_PreInit_Error = 2179976
        AU4x5419_Init_Error = 2179977
        AU4x5419_InitComplete_Error = 2179978
        AU4x5419_PreTest_Error = 2179979
        AU4x5419_Test_Error = 2179980
        AU4x5419_TestComplete_Error = 2179981
    End Enum

#End Region


#Region "Etats de l'unité"

    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' An invalid application ends PreInit at once: the non-Ok state is returned, and the
            ' common tasks, the parameter save and MyBase.PreInit are all skipped.
            Dim iocReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If iocReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return iocReadyState
            End If

            'Réalise les tâches communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Keeps the user's settings so that TestComplete can restore them after the exercise.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
        Catch exApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack. This catch must come before the general
            ' Exception catch, or already-wrapped errors would be wrapped a second time.
            Throw
        Catch exception As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exception)
            exApp.ErrorNumber = enuExceptionNumber.AU4x5419_PreInit_Error
            Trace.TraceError("Error : " & exApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exApp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is only reached when every step above succeeded, and its state becomes
        ' this phase's result.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        Dim ioFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim ioFolderInfos As FolderInfos
        Dim ioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            ' Copie du fichier dans le dossier de l'élève
            ioFolderInfos = New FolderInfos()
            ' The copy goes from the source path into the student's folder given by
            ' Paths.Item(Resources).
            ioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ioFolderInfos.DestinationFolder = Me.Paths.Item(Me.Resources)

            ' Both file names come from resource keys. File_DestinationName_1 is read again to
            ' open the copy here and by PreTest to find it, so all these uses must refer to the
            ' same name.
            ioFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ioFolderInfos.FileInfosList.Add(ioFileInfos)

            ' The copy must finish before Open, because the workbook opened is the copied file in
            ' the destination folder, not the source.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfos)

            ' The destination folder and file name are combined and then normalized with
            ' GetFullPath, which resolves relative segments before Excel receives the path.
            ioWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(ioFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ioWorkBook.Activate()
            If ioWorkBook IsNot Nothing Then
                ' After Activate, the active window belongs to the copied workbook, so that window
                ' is maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Réalise les tâches communes
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch exApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exception As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exception)
            exApp.ErrorNumber = enuExceptionNumber.AU4x5419_Init_Error
            Trace.TraceError("Error : " & exApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exApp
        Finally
            ' Only the local references are released. The workbook itself stays open in Excel for
            ' InitComplete to use.
            ioWorkBook = Nothing
            ioFileInfos = Nothing
            ioFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Dim ioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Relies on the workbook that Init activated still being the active one.
            ioWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Each Object(,) row pairs a sheet index with a cell address, so {1, "K9"} means cell
            ' K9 on sheet 1. PreTest later calls IsCommentOK with the same sheet and cell, so the
            ' two must stay in step.
            My.Component.InitComplete.CreateComment(Me.Resources, ioWorkBook, New Object(,) {{1, "K9"}})
            ' Activation de la cellule à renseigner
            My.Component.InitComplete.ActiveCell(Me.Resources, ioWorkBook, New Object(,) {{1, "G2"}})

            ' Saving writes the new comment and selected cell to the copied file before the
            ' student starts working.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            'Initialisation terminée
        Catch exApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exception As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exception)
            exApp.ErrorNumber = enuExceptionNumber.AU4x5419_InitComplete_Error
            Trace.TraceError("Error : " & exApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exApp
        Finally
            ioWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As ReadyState
        Dim ioReadyState As ReadyState
        Dim ioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' Each check in this chain returns its state as soon as it is not Ok, so the order
            ' matters and later checks can assume the earlier ones passed.
            ioReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Activation de l'application permet de s'assurer qu'il y aura bien une instance d'ouverte, évite un NullReferenceException
            My.Component.ApplicationManager.Activate()

            ' Edit mode is checked before any workbook is touched.
            ioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' The path is rebuilt exactly as Init built it, from the student folder plus
            ' File_DestinationName_1. ioWorkBook starts as Nothing and is handed to GetWorkBook
            ' before the checks that take a workbook.
            ioReadyState = My.Component.PreTest.GetWorkBook(Resources, ioWorkBook, Path.GetFullPath(Path.Combine(Me.Paths.Item(Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, ioWorkBook)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, ioWorkBook)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, ioWorkBook)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If


            ' Uses the same sheet 1 and cell K9 where InitComplete created the comment.
            ioReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, ioWorkBook, 1, "K9")
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            '-----------------------------------------------------------------------------
            ' Vérifelanguette Accueil Style forme : effet de texte wordart
            '-----------------------------------------------------------------------------

            ioReadyState = My.Component.PreTest.IsTextBoxOK(Me.Resources, ioWorkBook, 1)
            ' Checks the text box on sheet 1 before Test reads its text effect.
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'La tâche a été réalisée, elle peut se clôturer
        Catch exApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exception As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exception)
            exApp.ErrorNumber = enuExceptionNumber.AU4x5419_PreTest_Error
            Trace.TraceError("Error : " & exApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exApp
        Finally
            ioWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest runs only after every check has returned Ok.
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState
        Dim ia As Integer
        Dim ioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ioWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim ioTextBox As Microsoft.Office.Interop.Excel.Shape = Nothing
        ' The result is replaced on entry, so any object the caller passed in is discarded, and
        ' each graded path then sets Score and Message.
        result = New Result()

        ' This is fetched before the Try block, so a failure here is not wrapped with the Test
        ' error number.
        ioWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Sheets(1) in Excel interop is 1-based, so this is the first sheet.
            ioWorkSheet = ioWorkBook.Sheets(1)
            ' The shape is looked up by the name stored under Var_NameTextBox. If no shape has
            ' that name, Shapes.Item throws and the outer catch reports it as a Test error.
            ioTextBox = ioWorkSheet.Shapes.Item(Me.Resources.GetStringValue("Var_NameTextBox"))

            Try
                ' Reading TextEffect on a shape without a text effect throws. The inner catch
                ' grades that as 0 with Html_Response_A and returns Ok, so it is a student mistake
                ' and not a failure.
                ia = ioTextBox.TextEffect.PresetShape
            Catch exception As Exception
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End Try


            ' Only the CascadeDown preset earns a score. Any other preset, for example a plain
            ' arch, scores 0 with Html_Response_B.
            If (ia <> MsoPresetTextEffectShape.msoTextEffectShapeCascadeDown) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' The success path does not return here: it falls through to the final trace
                ' tagged "Ok".
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If
        Catch exApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exception As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exception)
            exApp.ErrorNumber = enuExceptionNumber.AU4x5419_Test_Error
            Trace.TraceError("Error : " & exApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exApp
        Finally
            ioWorkBook = Nothing
            ioWorkSheet = Nothing
            ioTextBox = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Every graded outcome returns Ok, and the grade itself travels back in result, not in the
        ' ReadyState.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' When the common tasks are not Ok, state None also triggers closing all files in the
            ' Jalralor folders, while other states return directly. In both cases the user
            ' parameters are not restored.
            Dim iocReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If iocReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If iocReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    ' A failure while closing replaces the CommonTasks state in what is returned.
                    Dim ioReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iocReadyState
            End If

            'Tâches spécifiques hérités de la pré-requis lors du testcomplete
            iocReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Reuses the PreTest edit-mode check, since files cannot be closed while a cell is
            ' being edited.
            If iocReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iocReadyState
            End If

            ' The working file is closed before CloseOtherFiles runs.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            iocReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If iocReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iocReadyState
            End If

            ' Hands back the parameters saved by PreInit, after the working and other files are
            ' closed and before the final sweep of the Jalralor folders.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            ' A final sweep closes anything still open in the student and template folders. A
            ' non-Ok state here skips the base TestComplete.
            iocReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If iocReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iocReadyState
            End If

        Catch exApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exception As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exception)
            exApp.ErrorNumber = enuExceptionNumber.AU4x5419_TestComplete_Error
            Trace.TraceError("Error : " & exApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exApp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only when every closing step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
